/*
 * Answers SELECT queries against a fixed set of sys_ metadata tables, such as catalogs, schemas,
 * tables, views, columns, keys, procedures, connection properties, SQL capabilities, query and
 * sync status, identity results, options and product information. GetColumns maps a sys_ table
 * name to its column definitions, which are built once into static lists under a shared lock,
 * along with any custom columns read from configuration. ExecuteQuery first calls GetColumns for
 * the queried table, so those caches, the custom column specs and the tables-views column index
 * exist before any rows are built. It then pulls filter values out of the WHERE clause, stores the
 * schema, table, column and procedure patterns in instance fields, and calls the matching List
 * method. That method turns connection lookups into ResultRow lists, and ExecuteQuery wraps them
 * in a PagedResultSet.
 */
using System;
using EvdeFen.Sql;

namespace FacebookConnector {
	/// <summary>
	/// Serves metadata queries for one connection session. The static column caches and custom
	/// column specs are shared by every instance, while the pattern fields are per-instance and are
	/// rewritten on each ExecuteQuery call.
	/// </summary>
	internal class FacebookMetadataAccess:ProxyIDataAccess, IQueryEvaluation {
		/// <summary>
		/// Each static metadata list below stays null until its Get*Metadata method builds it
		/// inside a lock on syncRoot. After that it is reused by every instance for the life of the
		/// process, so a configuration change made afterwards is not reflected.
		/// </summary>
		private static ItemList<EvdeFen.Sql.ColumnInfo> catalogsMetadata = null;
		private static ItemList<EvdeFen.Sql.ColumnInfo> schemasMetadata = null;
		private static ItemList<EvdeFen.Sql.ColumnInfo> tablesViewsMetadata = null;
		private static ItemList<EvdeFen.Sql.ColumnInfo> tablesMetadata = null;
		private static ItemList<EvdeFen.Sql.ColumnInfo> viewsMetadata = null;
		private static ItemList<EvdeFen.Sql.ColumnInfo> tableColumnsMetadata = null;
		private static ItemList<EvdeFen.Sql.ColumnInfo> viewColumnsMetadata = null;
		private static ItemList<EvdeFen.Sql.ColumnInfo> proceduresMetadata = null;
		private static ItemList<EvdeFen.Sql.ColumnInfo> procedureParametersMetadata = null;
		private static ItemList<EvdeFen.Sql.ColumnInfo> keyColumnsMetadata = null;
		private static ItemList<EvdeFen.Sql.ColumnInfo> foreignKeysMetadata = null;
		private static ItemList<EvdeFen.Sql.ColumnInfo> connectionPropsMetadata = null;
		private static ItemList<EvdeFen.Sql.ColumnInfo> sqlInfoMetadata = null;
		private static ItemList<EvdeFen.Sql.ColumnInfo> queryStatsMetadata = null;
		private static ItemList<EvdeFen.Sql.ColumnInfo> syncStatusMetadata = null;
		private static ItemList<EvdeFen.Sql.ColumnInfo> identityMetadata = null;
		private static ItemList<EvdeFen.Sql.ColumnInfo> indexesMetadata = null;
		private static ItemList<EvdeFen.Sql.ColumnInfo> optionsMetadata = null;
		private static ItemList<EvdeFen.Sql.ColumnInfo> informationMetadata = null;
		/// <summary>
		/// Maps each lowercased sys_tablesviews column name to its position, for example
		/// "catalogname" to 0 and "isupdateable" to 5. It is built in GetTablesViewsMetadata, and
		/// ListTablesViews relies on it to lay out row values, so that metadata must be built
		/// first.
		/// </summary>
		private static NameValueTable tablesViewsColumnIndex = null;
		/// <summary>
		/// Custom column lists parsed from configuration. Each stays null until its Ensure method
		/// runs, and then holds a non-null list, which may be empty.
		/// </summary>
		private static ItemList<CustomColumnSpec> customTableColumnSpecs = null;
		private static ItemList<CustomColumnSpec> customViewColumnSpecs = null;
		private static ItemList<CustomColumnSpec> customTableSpecs = null;
		private static ItemList<CustomColumnSpec> customViewSpecs = null;
		/// <summary>
		/// The table specs followed by the view specs, in that order. The sys_tablesviews column
		/// list is appended in this order, and ListTablesViews fills values in the same order.
		/// </summary>
		private static ItemList<CustomColumnSpec> customTablesViewsSpecs = null;
		private static ItemList<CustomColumnSpec> customCatalogSpecs = null;
		/// <summary>
		/// Patterns taken from the WHERE clause by ExecuteQuery and read later by the List methods.
		/// They carry state between the two, so a List method only sees the values of the current
		/// query when ExecuteQuery has set them first.
		/// </summary>
		private String schemaPattern = null, tablePattern = null, columnPattern = null;
		/// <summary>
		/// Set only in the sys_procedures and sys_procedureparameters branches of ExecuteQuery, so
		/// for any other table it keeps whatever an earlier query on this instance left in it.
		/// </summary>
		private String procedurePattern;
		/// <summary>
		/// Holds the session only when the supplied connection is a ConnectionSession. Otherwise it
		/// stays null, and nearly every method here would fail when it dereferences it.
		/// </summary>
		private ConnectionSession connection = null;
		/// <summary>
		/// Consulted by ListColumns for data type names before the fallback map is used. It is null
		/// when there is no session.
		/// </summary>
		private IDataTypeExtension dataTypeExtension = null;
		/// <summary>
		/// The single lock that guards building every static metadata cache and the custom spec
		/// lists.
		/// </summary>
		private static Object syncRoot = new Object();
		/// <summary>
		/// A format with four placeholders: the arguments A, B, C and D produce "FK_A_B_REF_C_D".
		/// </summary>
		private static String foreignKeyNameFormat = "FK_{0}_{1}_REF_{2}_{3}";

		/// <summary>
		/// Passes null as the second base argument. It keeps the session and its type extension
		/// only when the connection is a ConnectionSession.
		/// </summary>
		public FacebookMetadataAccess(IDataConnection dataConnection):base(dataConnection, null) {
			bool notSession = !(dataConnection is ConnectionSession);
			if (!notSession) {
				this.connection = ((ConnectionSession)dataConnection);
				this.dataTypeExtension = this.connection.GetTypeExtension();
			}
		}
		/// <summary>
		/// Replaces the session when the new connection is a ConnectionSession, but leaves
		/// dataTypeExtension as it was taken from the constructor's connection. Any other
		/// connection type is ignored, and the old session is kept.
		/// </summary>
		public void SetConnection(IDataConnection dataConnection) {
			bool notSession = !(dataConnection is ConnectionSession);
			if (!notSession) {
				this.connection = ((ConnectionSession)dataConnection);
			}
		}
		/// <summary>
		/// Wraps the query in a fresh QueryEvaluationResult without inspecting it.
		/// </summary>
		public IQueryEvaluationResult CanExecute(SQLQuery query) {
			IQueryEvaluationResult evaluation = new QueryEvaluationResult(query);
			return evaluation;
		}
		public IDataConnection GetConnection() {
			IDataConnection dataConnection = this.connection;
			return dataConnection;
		}
		/// <summary>
		/// Returns what connection.XJ returns, which requires a session to have been set.
		/// </summary>
		public override DbOption GetDbOption() {
			DbOption option = this.connection.XJ();
			return option;
		}
		/// <summary>
		/// Finds the column definitions by comparing the table name, ignoring case, against each
		/// known sys_ name in turn. Catalog and schema play no part. The first call for a name also
		/// builds that table's static cache, and for catalogs, tables, views, tables-views and the
		/// two column tables it also loads the custom column specs.
		/// </summary>
		public override EvdeFen.Sql.ColumnInfo[] GetColumns(string catalog, string schema, string table) {
			ColumnMetadata metadata;
			bool skip = !Strings.EqualsIgnoreCase("sys_catalogs", table);
			if (!skip) {
				metadata = this.GetCatalogsMetadata();
			} else {
				skip = !Strings.EqualsIgnoreCase("sys_schemas", table);
				if (!skip) {
					metadata = this.GetSchemasMetadata();
				} else {
					skip = !Strings.EqualsIgnoreCase("sys_tables", table);
					if (!skip) {
						metadata = this.GetTablesMetadata();
					} else {
						skip = !Strings.EqualsIgnoreCase("sys_views", table);
						if (!skip) {
							metadata = this.GetViewsMetadata();
						} else {
							skip = !Strings.EqualsIgnoreCase("sys_tablesviews", table);
							if (!skip) {
								metadata = this.GetTablesViewsMetadata();
							} else {
								skip = !Strings.EqualsIgnoreCase("sys_tablecolumns", table);
								if (!skip) {
									metadata = this.GetTableColumnsMetadata();
								} else {
									skip = !Strings.EqualsIgnoreCase("sys_viewcolumns", table);
									if (!skip) {
										metadata = this.GetViewColumnsMetadata();
									} else {
										skip = !Strings.EqualsIgnoreCase("sys_procedures", table);
										if (!skip) {
											metadata = this.GetProceduresMetadata();
										} else {
											skip = !Strings.EqualsIgnoreCase("sys_procedureparameters", table);
											if (!skip) {
												metadata = this.GetProcedureParametersMetadata();
											} else {
												skip = !Strings.EqualsIgnoreCase("sys_keycolumns", table);
												if (!skip) {
													metadata = this.GetKeyColumnsMetadata();
												} else {
													skip = !Strings.EqualsIgnoreCase("sys_foreignkeys", table);
													if (!skip) {
														metadata = this.GetForeignKeysMetadata();
													} else {
														// Both spellings, sys_connection_props and
														// sys_connection_properties, share one definition.
														skip = !Strings.EqualsIgnoreCase("sys_connection_props", table) && !Strings.EqualsIgnoreCase("sys_connection_properties", table);
														if (!skip) {
															metadata = this.GetConnectionPropsMetadata();
														} else {
															skip = !Strings.EqualsIgnoreCase("sys_sqlinfo", table);
															if (!skip) {
																metadata = this.GetSqlInfoMetadata();
															} else {
																skip = !Strings.EqualsIgnoreCase("sys_querystats", table);
																if (!skip) {
																	metadata = this.GetQueryStatsMetadata();
																} else {
																	skip = !Strings.EqualsIgnoreCase("sys_syncstatus", table);
																	if (!skip) {
																		metadata = this.GetSyncStatusMetadata();
																	} else {
																		skip = !Strings.EqualsIgnoreCase("sys_identity", table);
																		if (!skip) {
																			metadata = this.GetIdentityMetadata();
																		} else {
																			skip = !Strings.EqualsIgnoreCase("sys_indexes", table);
																			if (!skip) {
																				metadata = this.GetIndexesMetadata();
																			} else {
																				skip = !Strings.EqualsIgnoreCase("sys_options", table);
																				if (!skip) {
																					metadata = this.GetOptionsMetadata();
																				} else {
																					skip = !Strings.EqualsIgnoreCase("sys_information", table);
																					if (!skip) {
																						metadata = this.GetInformationMetadata();
																					} else {
																						// Any other name fails with a FilterException whose
																						// message reads "The table [name] does not exist.",
																						// for example "The table [sys_foo] does not exist."
																						string source = "";
																						string format = "The table [{0}] does not exist.";
																						Object[] args = new Object[1];
																						args[0] = table;
																						throw new FilterException(source, MessageFormatter.H(format, args));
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
			// Converts the ColumnMetadata back into an array for the caller.
			EvdeFen.Sql.ColumnInfo[] colInfo = metadata.F();
			return colInfo;
		}
		/// <summary>
		/// Only SELECT statements are accepted. When the statement names a table, GetColumns is
		/// called first, which also prepares the static caches and custom specs the List methods
		/// depend on. WHERE values and patterns are then extracted and the matching List method is
		/// called. An unmatched table name yields an empty result rather than an error.
		/// </summary>
		public override IResultSet ExecuteQuery(SQLQuery query, QueryParameterCollection parameters, int flags) {
			SqlParser parser = query.GetQuery();
			// GetSelect returns null for anything that is not a SELECT, and that case is rejected
			// with code 400.
			bool skip = !(parser.GetSelect() == null);
			if (!skip) {
				throw MetadataErrorFactory.Create(400, MessageFormatter.H("Only SELECT queries can be executed on metadata tables.", new Object[0]));
			}
			SqlQueryStatement sqlQueryStatement = parser.GetSelect();
			SqlTable table = sqlQueryStatement.GetTable();
			// Maps the lowercased table name to its column metadata, for the formula builder and
			// the visitor.
			CountingMap<String, ColumnMetadata> tableMetadata = new CountingMap<String, ColumnMetadata>();
			// Without a named table, column lookup and the visitor are skipped entirely. The
			// dispatch below then matches no sys_ name and the result is empty.
			skip = (table == null || Strings.IsNullOrEmpty(table.GetName()));
			if (!skip) {
				EvdeFen.Sql.ColumnInfo[] colInfo = this.GetColumns(table.GetCatalog(), table.GetSchema(), table.GetName());
				skip = Strings.IsNullOrEmpty(sqlQueryStatement.GetTableName());
				if (!skip) {
					// The key is lowercased, so "SYS_Tables" and "sys_tables" register under the
					// same entry, "sys_tables".
					tableMetadata.k(sqlQueryStatement.GetTableName().ToLower(), new ColumnMetadata(colInfo));
				}
				// The formula builder and the MetadataVisitor are run over the parsed statement
				// using the table-name map before any rows are produced. An exception from either
				// aborts the query.
				FormulaBuilder formulaBuilder = new FormulaBuilder(this.connection);
				formulaBuilder.E(parser, tableMetadata);
				MetadataVisitor visitor = new MetadataVisitor(this.connection, formulaBuilder, table.GetCatalog(), table.GetSchema(), table.GetName(), tableMetadata);
				sqlQueryStatement.Accept(visitor);
			}
			// When ExecutionFlags.x accepts the flags, an empty paged result carrying the
			// statement is returned, and no connection lookups run.
			skip = !ExecutionFlags.x(flags);
			if (!skip) {
				PagedResultSet emptyResult = new PagedResultSet(new ItemList<ResultRow>(), sqlQueryStatement, (IConnectionContext)this.connection, null);
				return emptyResult;
			}
			String columnName = null, tableName = null, schemaName = null;
			bool pseudoColumnsOnly = false;
			// The IsPseudoColumn criterion is converted with Strings.xj, using false as the second
			// argument. The result decides whether ListColumns keeps only pseudo columns.
			pseudoColumnsOnly = Strings.xj(this.GetCriteriaValue(sqlQueryStatement, "IsPseudoColumn", parameters), false);
			String catalogName = this.GetCriteriaValue(sqlQueryStatement, "CatalogName", parameters);
			// Passing true asks CriteriaResolver for a pattern-form right-hand side. The results
			// are stored in fields, because ListTables, ListViews, ListColumns and the other List
			// methods read them later.
			schemaPattern = this.ResolveCriteriaValue(sqlQueryStatement, "SchemaName", parameters, true);
			tablePattern = this.ResolveCriteriaValue(sqlQueryStatement, "TableName", parameters, true);
			columnPattern = this.ResolveCriteriaValue(sqlQueryStatement, "ColumnName", parameters, true);
			// One builder is passed to every Strings.pD call below and is read through ToString
			// after each call.
			TextBuilder patternText = new TextBuilder();
			// With no pattern-form criterion, the plain SchemaName value is used. With one, the
			// name passed on comes from patternText when Strings.pD returns false and is null when
			// it returns true, and the raw pattern stays in schemaPattern for the List methods.
			skip = !(schemaPattern == null);
			if (!skip) {
				schemaName = this.GetCriteriaValue(sqlQueryStatement, "SchemaName", parameters);
			} else {
				schemaName = ((!Strings.pD(schemaPattern, patternText)) ? patternText.ToString() : null);
			}
			// Same choice as for the schema: a plain TableName value, or a name derived from
			// tablePattern through patternText.
			skip = !(tablePattern == null);
			if (!skip) {
				tableName = this.GetCriteriaValue(sqlQueryStatement, "TableName", parameters);
			} else {
				tableName = ((!Strings.pD(tablePattern, patternText)) ? patternText.ToString() : null);
			}
			skip = !(columnPattern == null);
			if (!skip) {
				columnName = this.GetCriteriaValue(sqlQueryStatement, "ColumnName", parameters);
			} else {
				// The ternary is written the other way round, but the result matches the schema
				// and table cases: null when Strings.pD returns true, the builder text otherwise.
				columnName = (Strings.pD(columnPattern, patternText) ? null : patternText.ToString());
			}
			Object criteria;
			// The whole WHERE condition is evaluated once here, and only the outcome decides
			// whether any listing runs.
			if (sqlQueryStatement.GetCriteria() != null) {
				criteria = sqlQueryStatement.GetCriteria().Evaluate();
			} else {
				criteria = null;
			}
			ItemList<ResultRow> list = null;
			// If a WHERE clause exists and evaluates to null or to false, listing is skipped and
			// the result set is empty. A query with no WHERE clause always lists.
			skip = sqlQueryStatement.GetCriteria() != null && (criteria == null || criteria.Equals(false));
			if (!skip) {
				// Dispatches on the statement's table name, ignoring case, in the same order as
				// GetColumns. The custom spec lists passed here are the static ones that
				// GetColumns has just ensured.
				skip = !Strings.EqualsIgnoreCase("sys_catalogs", sqlQueryStatement.GetTableName());
				if (!skip) {
					list = this.ListCatalogs(FacebookMetadataAccess.customCatalogSpecs);
				} else {
					skip = !Strings.EqualsIgnoreCase("sys_schemas", sqlQueryStatement.GetTableName());
					if (!skip) {
						list = this.ListSchemas(catalogName);
					} else {
						skip = !Strings.EqualsIgnoreCase("sys_tables", sqlQueryStatement.GetTableName());
						if (!skip) {
							// TableType may have several right-hand sides, so every one is
							// collected. The result is null when there are none.
							String[] tableTypes = this.GetCriteriaValues(sqlQueryStatement, "TableType", parameters);
							list = this.ListTables(catalogName, schemaName, tableName, tableTypes, FacebookMetadataAccess.customTableSpecs);
						} else {
							skip = !Strings.EqualsIgnoreCase("sys_views", sqlQueryStatement.GetTableName());
							if (!skip) {
								list = this.ListViews(catalogName, schemaName, tableName, FacebookMetadataAccess.customViewSpecs);
							} else {
								skip = !Strings.EqualsIgnoreCase("sys_tablesviews", sqlQueryStatement.GetTableName());
								if (!skip) {
									list = this.ListTablesViews(catalogName, schemaName, tableName);
								} else {
									skip = !Strings.EqualsIgnoreCase("sys_tablecolumns", sqlQueryStatement.GetTableName());
									if (!skip) {
										// A true IsKey criterion selects option 3, which keeps
										// only key columns in ListColumns. Otherwise option 1 is
										// used.
										String isKeyValue = this.GetCriteriaValue(sqlQueryStatement, "IsKey", parameters);
										bool onlyKey = Strings.xj(isKeyValue, false);
										list = this.ListColumns(catalogName, schemaName, tableName, columnName, (onlyKey ? 3 : 1), pseudoColumnsOnly, FacebookMetadataAccess.customTableColumnSpecs);
									} else {
										skip = !Strings.EqualsIgnoreCase("sys_viewcolumns", sqlQueryStatement.GetTableName());
										if (!skip) {
											String isKeyValue = this.GetCriteriaValue(sqlQueryStatement, "IsKey", parameters);
											bool onlyKey = Strings.xj(isKeyValue, false);
											list = this.ListColumns(catalogName, schemaName, tableName, columnName, (onlyKey ? 3 : 1), pseudoColumnsOnly, FacebookMetadataAccess.customViewColumnSpecs);
										} else {
											skip = !Strings.EqualsIgnoreCase("sys_indexes", sqlQueryStatement.GetTableName());
											if (!skip) {
												list = this.ListIndexes(catalogName, schemaName, tableName);
											} else {
												skip = !Strings.EqualsIgnoreCase("sys_procedures", sqlQueryStatement.GetTableName());
												if (!skip) {
													// The catalog and schema are read again as plain
													// values, which overrides the pattern-derived
													// schemaName computed above for this branch.
													catalogName = this.GetCriteriaValue(sqlQueryStatement, "CatalogName", parameters);
													schemaName = this.GetCriteriaValue(sqlQueryStatement, "SchemaName", parameters);
													String procedureName = this.GetCriteriaValue(sqlQueryStatement, "ProcedureName", parameters);
													String procType = this.GetCriteriaValue(sqlQueryStatement, "ProcedureType", parameters);
													// The raw procedure criterion becomes
													// procedurePattern, and the name passed on is
													// derived from it through Strings.pD and
													// patternText, in the same way as the schema and
													// table names.
													procedurePattern = procedureName;
													procedureName = ((!Strings.pD(procedurePattern, patternText)) ? patternText.ToString() : null);
													list = this.ListProcedures(catalogName, schemaName, procedureName, procType);
												}
												else {
													skip = !Strings.EqualsIgnoreCase("sys_procedureparameters", sqlQueryStatement.GetTableName());
													if (!skip) {
														catalogName = this.GetCriteriaValue(sqlQueryStatement, "CatalogName", parameters);
														schemaName = this.GetCriteriaValue(sqlQueryStatement, "SchemaName", parameters);
														String procedureName = this.GetCriteriaValue(sqlQueryStatement, "ProcedureName", parameters);
														String paramName = this.GetCriteriaValue(sqlQueryStatement, "ColumnName", parameters);
														procedurePattern = procedureName;
														procedureName = ((!Strings.pD(procedurePattern, patternText)) ? patternText.ToString() : null);
														list = this.ListProcedureParameters(catalogName, schemaName, procedureName, paramName);
													}
													else {
														skip = !Strings.EqualsIgnoreCase("sys_keycolumns", sqlQueryStatement.GetTableName());
														if (!skip) {
															// The key option starts at 2, meaning primary and
															// foreign keys together. A true IsForeignKey
															// criterion gives 4 and takes precedence; otherwise
															// a true IsKey criterion gives 3.
															String isForeignKeyValue = this.GetCriteriaValue(sqlQueryStatement, "IsForeignKey", parameters);
															bool onlyForeignKeys = Strings.xj(isForeignKeyValue, false);
															int keyOption = 2;
															if (onlyForeignKeys) {
																keyOption = 4;
															} else {
																String isKeyValue = this.GetCriteriaValue(sqlQueryStatement, "IsKey", parameters);
																bool onlyKeys = Strings.xj(isKeyValue, false);
																if (onlyKeys) {
																	keyOption = 3;
																}
															}
															list = this.ListKeyColumns(catalogName, schemaName, tableName, columnName, keyOption, pseudoColumnsOnly, null);
														}
														else {
															skip = !Strings.EqualsIgnoreCase("sys_foreignkeys", sqlQueryStatement.GetTableName());
															if (!skip) {
																// Only ForeignKeyType equal to
																// FOREIGNKEY_TYPE_EXPORT, ignoring case, selects
																// option 6 (exported keys). Anything else, including
																// no criterion, keeps 5 (imported keys).
																int foreignKeyOption = 5;
																String foreignKeyType = this.GetCriteriaValue(sqlQueryStatement, "ForeignKeyType", parameters);
																skip = !Strings.EqualsIgnoreCase("FOREIGNKEY_TYPE_EXPORT", foreignKeyType);
																if (!skip) {
																	foreignKeyOption = 6;
																}
																list = this.ListForeignKeys(catalogName, schemaName, tableName, columnName, foreignKeyOption, pseudoColumnsOnly, null);
															} else {
																skip = !Strings.EqualsIgnoreCase("sys_connection_props", sqlQueryStatement.GetTableName()) && !Strings.EqualsIgnoreCase("sys_connection_properties", sqlQueryStatement.GetTableName());
																if (!skip) {
																	// Starts from the property table built by
																	// ProviderSettings and fills in live values from the
																	// current session.
																	var propertyTable = ProviderSettings.BuildConnectionProperties();

																	var connectionPropertyNames = this.connection.ListConnectionPropertyNames();
																	for (int index = 0; index < propertyTable.x(); index++) {
																		var row = propertyTable.k(index);
																		var property = Strings.vH(row.GetValue("PropertyName"));
																		// Rows named RTK, OAuthClientId or OAuthClientSecret
																		// keep their Value cell unset, so their live
																		// settings are not copied into the result.
																		if (StringHelper.C(property, "RTK") || StringHelper.C(property, "OAuthClientId") || StringHelper.C(property, "OAuthClientSecret")) {
																			continue;
																		}
																		// Only properties the session actually lists get a
																		// Value. Other rows keep whatever the property table
																		// already held.
																		if (connectionPropertyNames.Contains(property)) {
																			propertyTable.k(index).Set("Value", this.connection.GetConnectionProperty(property));
																		}
																	}
																	// Adds one extra row for each session property whose
																	// name starts with _persist_. These names are not in
																	// the base property table.
																	for (int index = 0; index < connectionPropertyNames.H(); index++) {
																		// The name is lowercased before the prefix test, so
																		// "_Persist_Token" matches. The row then carries
																		// "_persist_token", and that lowercased name is also
																		// what is passed to GetConnectionProperty.
																		var propertyName = connectionPropertyNames.RK(index).ToLower();
																		if (propertyName.StartsWith("_persist_")) {
																			// As in the loop above, names containing rtk,
																			// oauthclientid or oauthclientsecret get no row at
																			// all.
																			if (propertyName.Contains("rtk") || propertyName.Contains("oauthclientid") || propertyName.Contains("oauthclientsecret")) {
																				continue;
																			}
																			// Compared with the ten columns declared in
																			// GetConnectionPropsMetadata, these values give the
																			// name, a fixed description, type String, empty
																			// Values and Default, category Session, Required
																			// false, the live value, and True for
																			// IsSessionProperty and IsSensitive. The name is
																			// repeated as an eleventh value.
																			var row = new ItemList<string> {
																				propertyName,
																				"This is a session property, used to save information about this connection.",
																				"String",
																				"",
																				"",
																				"Session",
																				"false",
																				this.connection.GetConnectionProperty(propertyName),
																				"True",
																				"True",
																				propertyName
																			};
																			propertyTable.F(row.F(), ConnectionPropertyTable.b);
																		}
																	}
																	propertyTable.W();
																	list = propertyTable.I();
																} else {
																	skip = !Strings.EqualsIgnoreCase("sys_sqlinfo", sqlQueryStatement.GetTableName());
																	if (!skip) {
																		// The raw WHERE condition is passed on so that
																		// ListSqlInfo can apply its own simple row filter.
																		list = this.ListSqlInfo(sqlQueryStatement.GetCriteria(), this.connection);
																	} else {
																		skip = !Strings.EqualsIgnoreCase("sys_querystats", sqlQueryStatement.GetTableName());
																		if (!skip) {
																			// Id and ConnectionId are read as plain values.
																			// Either may be null, in which case it is passed on
																			// as null to the status reader.
																			String id = this.GetCriteriaValue(sqlQueryStatement, "Id", parameters);
																			String connectionId = this.GetCriteriaValue(sqlQueryStatement, "ConnectionId", parameters);
																			list = this.ListQueryStats(connectionId, id);
																		} else {
																			skip = !Strings.EqualsIgnoreCase("sys_syncstatus", sqlQueryStatement.GetTableName());
																			if (!skip) {
																				// A missing Query criterion leaves replicateQuery
																				// null. ListSyncStatus then runs with a null
																				// statement.
																				String replicateQuery = this.GetCriteriaValue(sqlQueryStatement, "Query", parameters);
																				list = this.ListSyncStatus(replicateQuery);
																			} else {
																				skip = !Strings.EqualsIgnoreCase("sys_identity", sqlQueryStatement.GetTableName());
																				if (!skip) {
																					list = this.ListIdentity();
																				} else {
																					skip = !Strings.EqualsIgnoreCase("sys_options", sqlQueryStatement.GetTableName());
																					if (!skip) {
																						// The options listing uses no instance state. It is
																						// filtered by the WHERE condition in the same way as
																						// sys_sqlinfo.
																						list = FacebookMetadataAccess.ListOptions(sqlQueryStatement.GetCriteria());
																					} else {
																						skip = !Strings.EqualsIgnoreCase("sys_information", sqlQueryStatement.GetTableName());
																						if (!skip) {
																							list = this.ListInformation();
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
			// A null list means no branch matched or listing was skipped, and it becomes an empty
			// row list so the result set is never built from null.
			PagedResultSet resultSet = new PagedResultSet((list == null) ? new ItemList<ResultRow>() : list, sqlQueryStatement, (IConnectionContext)this.connection, null);
			return resultSet;
		}
		/// <summary>
		/// Reads catalogs from the session and builds one row per catalog. A null array from the
		/// session yields an empty list, and any exception is rethrown as a FilterException
		/// carrying the same message.
		/// </summary>
		private ItemList<ResultRow> ListCatalogs(ItemList<CustomColumnSpec> customColumns) {
			CatalogInfo[] list = null;
			try {
				list = this.connection.d();
			} catch (Exception e) {
				throw new FilterException("GetSchemas", Strings.LT(e), e);
			}
			ItemList<ResultRow> rows = new ItemList<ResultRow>();
			if (list != null) {
				foreach (var catalogInfo in list) {
					ResultRow row = RowFactory.CreateRow();
					row.Set("CatalogName", catalogInfo.GetCatalogName());
					// Each custom spec adds a column whose value is the catalog's extra info
					// stored under the spec's key.
					if (customColumns != null) {
						foreach (var customColumn in customColumns) {
							row.Set(customColumn.ColumnName, catalogInfo.GetExtraInfo(customColumn.ExtraInfoKey));
						}
					}
					rows.Add(row);
				}
			}
			return rows;
		}
		/// <summary>
		/// Builds one CatalogName and SchemaName row per schema the session returns for the
		/// catalog. A null catalog is passed through as it is.
		/// </summary>
		private ItemList<ResultRow> ListSchemas(String catalogName) {
			SchemaInfo[] list = null;
			try {
				list = this.connection.M(catalogName);
			} catch (Exception e) {
				throw new FilterException("GetCatalogs", Strings.LT(e), e);
			}
			ItemList<ResultRow> rows = new ItemList<ResultRow>();
			if (list != null) {
				foreach (var schemaInfo in list) {
					ResultRow row = RowFactory.CreateRow();
					row.Set("CatalogName", schemaInfo.GetCatalogName());
					row.Set("SchemaName", schemaInfo.GetSchemaName());
					rows.Add(row);
				}
			}
			return rows;
		}
		/// <summary>
		/// The table listing options come from the ExpandCatalogSchemas connection option and the
		/// SortTables configuration. The call made depends on whether CustomizedTableTypes is
		/// configured. Afterwards the stored schema and table patterns are applied to the list, and
		/// each entry becomes a row.
		/// </summary>
		private ItemList<ResultRow> ListTables(String catalogName, String schemaName, String tableName, String[] tableTypes, ItemList<CustomColumnSpec> customColumns) {
			TableListOptions options = new TableListOptions();
			options.c = this.connection.tc(DbOptions.ExpandCatalogSchemas, true);
			options.T = false;
			options.s = ConnectorConfiguration.optionBuilder.GetConfigAsBoolean(DbOptions.SortTables, true);
			TableInfoList tables;
			try {
				// When CustomizedTableTypes is configured, table lookup goes through connection.h;
				// otherwise it goes through connection.R. Both receive the same arguments.
				if (ConnectorConfiguration.optionBuilder.GetConfigAsObject(DbOptions.CustomizedTableTypes, null) != null) {
					tables = this.connection.h(catalogName, schemaName, tableName, tableTypes, options);
				}
				else {
					tables = this.connection.R(catalogName, schemaName, tableName, tableTypes, options);
				}
			}
			catch (Exception e) {
				throw new FilterException("", Strings.LT(e), e);
			}
			// The pattern is applied only when Strings.pD returns true for it and the field is not
			// null. This is the case in which ExecuteQuery passed a null name to the lookup, so
			// the list is narrowed by this call on the SchemaName column instead.
			if (Strings.pD(this.schemaPattern, null) && this.schemaPattern != null) {
				tables.C(5, this.schemaPattern, "SchemaName");
			}
			if (Strings.pD(this.tablePattern, null) && this.tablePattern != null) {
				tables.C(5, this.tablePattern, "TableName");
			}
			// Column order in each row follows the names set here, plus one column per custom
			// table spec holding that table's extra info.
			var result = new ItemList<ResultRow>();
			for (int index = 0; index < tables.x(); index++) {
				var row = RowFactory.CreateRow();
				var tableInfo = tables.T(index);
				row.Set("CatalogName", tableInfo.GetCatalogName());
				row.Set("SchemaName", tableInfo.GetSchemaName());
				row.Set("TableName", tableInfo.GetTableName());
				row.Set("TableType", tableInfo.GetTableType());
				row.Set("Description", tableInfo.GetRemark());
				if (customColumns != null) {
					foreach (var customColumn in customColumns) {
						row.Set(customColumn.ColumnName, tableInfo.GetExtraInfo(customColumn.ExtraInfoKey));
					}
				}
				result.Add(row);
			}
			return result;
		}
		/// <summary>
		/// Builds one row per record affected by the session's last batch, with Id, Batch,
		/// Operation and an optional Message. The records come either from batchInfo's list or,
		/// when that list is null, from the internal LastResultInfo result. With no batch info, the
		/// result is empty.
		/// </summary>
		private ItemList<ResultRow> ListIdentity() {
			BatchInfo batchInfo = this.connection.vv();
			ItemList<ResultRow> result = new ItemList<ResultRow>();
			if (batchInfo != null) {
				// The first key column of the batch's table names the Id source. The result is
				// empty when there is no such column or the lookup fails.
				String idColumn = FacebookMetadataAccess.GetFirstKeyColumnName(batchInfo.q(), this.connection);
				var list = batchInfo.l();
				var batch = batchInfo.d();
				SqlParser parser = batchInfo.C();
				// The statement type of the batch's parser sets Operation, for example an INSERT
				// gives INSERTED. With no parser, or any other type, it stays UNKNOWN.
				var operation = "UNKNOWN";
				if (parser != null) {
					if (parser.GetStatementType() == StatementType.INSERT) {
						operation = "INSERTED";
					} else if (parser.GetStatementType() == StatementType.UPDATE) {
						operation = "UPDATED";
					} else if (parser.GetStatementType() == StatementType.DELETE) {
						operation = "DELETED";
					} else if (parser.GetStatementType() == StatementType.UPSERT) {
						operation = "UPSERTED";
					}
				}
				if (list != null) {
					foreach (var record in list) {
						var row = RowFactory.CreateRow();
						// Without a known key column, the record's own "Id" value is used.
						row.Set("Id", record.GetValue(Strings.IsNullOrEmpty(idColumn) ? "Id" : idColumn));
						row.Set("Batch", batch);
						row.Set("Operation", operation);
						// A failed record gets a Message only when it has an ErrorMessage. Status
						// code 400 with message "Bad" gives "400:Bad"; the message "Bad" with no
						// code gives "FAILED"; no message gives no Message cell.
						if (!Strings.xj(record.GetValue("Success"), false)) {
							var errorMessage = record.GetValue("ErrorMessage");
							var errorStatusCode = record.GetValue("ErrorStatusCode");
							if (!Strings.IsNullOrEmpty(errorMessage)) {
								var message = Strings.IsNullOrEmpty(errorStatusCode) ? "FAILED" : (errorStatusCode + ":" + errorMessage);
								row.Set("Message", message);
							}
						}
						result.Add(row);
					}
				}
				else {
					// With no record list, the rows are read from the internal query runner's
					// LastResultInfo result instead.
					IInternalQueryRunner queryRunner = this.connection.l();
					IResultSet resultSet;
					ColumnMetadata lastResultInfoRecord;
					try {
						resultSet = queryRunner.F("LastResultInfo");
						lastResultInfoRecord = new ColumnMetadata(resultSet.GetMetadata());
					}
					catch (Exception) {
						// If LastResultInfo cannot be read, the result is empty rather than an
						// error.
						return result;
					}
					try {
						int successIndex = lastResultInfoRecord.x("Success", null);
						int statusCodeIndex = lastResultInfoRecord.x("ErrorStatusCode", null);
						int messageIndex = lastResultInfoRecord.x("ErrorMessage", null);
						// With no key column name, idIndex is -1, and the Id cell is left unset on
						// every row below.
						int idIndex = (!Strings.IsNullOrEmpty(idColumn)) ? lastResultInfoRecord.x(idColumn, null) : (-1);
						while (resultSet.Next()) {
							var row = RowFactory.CreateRow();

							if (idIndex > -1) {
								row.Set("Id", (String)resultSet.GetValue(idIndex, 16));
							}
							row.Set("Batch", batch);
							row.Set("Operation", operation);
							// The success and failure handling mirrors the record-list path: a
							// failed row gets "code:message" or "FAILED" only when a message
							// exists.
							if (!(bool)resultSet.GetValue(successIndex, 3)) {
								var errorMessage = (String)resultSet.GetValue(messageIndex, 16);
								var errorStatusCode = (String)resultSet.GetValue(statusCodeIndex, 16);

								if (!Strings.IsNullOrEmpty(errorMessage)) {
									var message = Strings.IsNullOrEmpty(errorStatusCode) ? "FAILED" : (errorStatusCode + ":" + errorMessage);
									row.Set("Message", message);
								}
							}
							result.Add(row);
						}
					}
					finally {
						try {
							resultSet.Close();
						}
						catch (Exception) {
						}
					}
				}
			}
			
			return result;
		}
		/// <summary>
		/// Lists index entries for the table, applies the stored schema and table patterns, and
		/// writes one row per entry. Booleans and numbers are turned into strings by concatenation.
		/// </summary>
		private ItemList<ResultRow> ListIndexes(String catalogName, String schemaName, String tableName) {
			IndexInfoList indexes = null;
			indexes = this.connection.T(catalogName, schemaName, tableName);
			if (Strings.pD(this.schemaPattern, null) && this.schemaPattern != null) {
				indexes.C(5, this.schemaPattern, "SchemaName");
			}
			if (Strings.pD(this.tablePattern, null) && this.tablePattern != null) {
				indexes.C(5, this.tablePattern, "TableName");
			}
			var result = new ItemList<ResultRow>();
			for (int index = 0; index < indexes.x(); index++) {
				var indexInfo = indexes.H(index);
				var row = RowFactory.CreateRow();
				row.Set("CatalogName", indexInfo.GetCatalogName());
				row.Set("SchemaName", indexInfo.GetSchemaName());
				row.Set("TableName", indexInfo.GetTableName());
				row.Set("IndexName", indexInfo.GetIndexName());
				row.Set("ColumnName", indexInfo.GetColumnName());
				// Concatenating with "" stores the booleans as "True" or "False", as .NET bool
				// formatting does.
				row.Set("IsUnique", indexInfo.GetIsUnique() + "");
				row.Set("IsPrimary", indexInfo.GetIsprimary() + "");
				row.Set("Type", indexInfo.GetType() + "");
				row.Set("SortOrder", indexInfo.GetSortOrder());
				row.Set("Ordinal_Position", indexInfo.GetOrdinal() + "");
				result.Add(row);
			}
			return result;
		}
		/// <summary>
		/// Like ListTables but reads views. It also adds IsUpdateable, which is computed with VIEW
		/// as the type, so for views the default is "false".
		/// </summary>
		private ItemList<ResultRow> ListViews(String catalogName, String schemaName, String tableName, ItemList<CustomColumnSpec> customColumns) {
			TableInfoList views = this.connection.C(catalogName, schemaName, tableName);
			if (Strings.pD(this.schemaPattern, null) && this.schemaPattern != null) {
				views.C(5, this.schemaPattern, "SchemaName");
			}
			if (Strings.pD(this.tablePattern, null) && this.tablePattern != null) {
				views.C(5, this.tablePattern, "TableName");
			}
			var result = new ItemList<ResultRow>();
			for (int index = 0; index < views.x(); index++) {
				var row = RowFactory.CreateRow();
				var tableInfo = views.T(index);
				row.Set("CatalogName", tableInfo.GetCatalogName());
				row.Set("SchemaName", tableInfo.GetSchemaName());
				row.Set("TableName", tableInfo.GetTableName());
				row.Set("TableType", tableInfo.GetTableType());
				row.Set("Description", tableInfo.GetRemark());
				row.Set("IsUpdateable", FacebookMetadataAccess.GetIsUpdateable(tableInfo, "VIEW"));
				if (customColumns != null) {
					foreach (var customColumn in customColumns) {
						row.Set(customColumn.ColumnName, tableInfo.GetExtraInfo(customColumn.ExtraInfoKey));
					}
				}
				result.Add(row);
			}
			return result;
		}
		/// <summary>
		/// Lists tables and views together. Each row is built positionally against
		/// tablesViewsColumnIndex rather than by name, so the values must be added in exactly the
		/// order GetTablesViewsMetadata declared its columns.
		/// </summary>
		private ItemList<ResultRow> ListTablesViews(String catalogName, String schemaName, String tableName) {
			TableInfoList tables = this.connection.l(catalogName, schemaName, tableName, false);
			if (Strings.pD(this.schemaPattern, null) && this.schemaPattern != null) {
				tables.C(5, this.schemaPattern, "SchemaName");
			}
			if (Strings.pD(this.tablePattern, null) && this.tablePattern != null) {
				tables.C(5, this.tablePattern, "TableName");
			}
			// Sorting runs only when the SortTables connection option, defaulting to true, is set.
			if (this.connection.tc(DbOptions.SortTables, true)) {
				tables.W();
			}
			var result = new ItemList<ResultRow>();
			for (int index = 0; index < tables.x(); index++) {
				// The capacity comes from the column index, which GetTablesViewsMetadata must
				// already have built. ExecuteQuery ensures this through its GetColumns call.
				var values = new ObjectList(tablesViewsColumnIndex.G());
				var tableInfo = tables.T(index);
				values.Add(tableInfo.GetCatalogName());
				values.Add(tableInfo.GetSchemaName());
				values.Add(tableInfo.GetTableName());
				values.Add(tableInfo.GetTableType());
				values.Add(tableInfo.GetRemark());
				// Passing null makes GetIsUpdateable use the entry's own type, so tables default
				// to "true" and views to "false".
				values.Add(FacebookMetadataAccess.GetIsUpdateable(tableInfo, null));

				// Only a TABLE type, ignoring case, counts as a table. Every other type fills the
				// view slots.
				var isTable = Strings.EqualsIgnoreCase("TABLE", tableInfo.GetTableType());
				// The table-spec slots come first, matching customTablesViewsSpecs. With one table
				// spec A and one view spec B, a TABLE row ends with A's extra info followed by
				// null, and a VIEW row ends with null followed by B's extra info.
				if (customTableSpecs != null) {
					foreach (var spec in customTableSpecs) {
						if (isTable) {
							values.Add(tableInfo.GetExtraInfo(spec.ExtraInfoKey));
						} else {
							values.Add(null);
						}
					}
				}
				if (customViewSpecs != null) {
					foreach (var spec in customViewSpecs) {
						if (isTable) {
							values.Add(null);
						} else {
							values.Add(tableInfo.GetExtraInfo(spec.ExtraInfoKey));
						}
					}
				}
				// The row wraps the positional values together with the shared column index.
				result.Add(new IResultRowSource(new IResultRow("", new RowSourceOptions(false, tablesViewsColumnIndex, values, null)), true));
			}
			return result;
		}
		/// <summary>
		/// Builds column rows for sys_tablecolumns and sys_viewcolumns. The option value decides
		/// the lookup (2 or more, or below 2) and whether only key columns are kept (3). Failed
		/// lookups are reported to the session and leave the list empty. The stored patterns, the
		/// pseudo-column rules and the exact column name then narrow the rows.
		/// </summary>
		private ItemList<ResultRow> ListColumns(String catalogName, String schemaName, String tableName, String columnName, int option, bool pseudoColumnsOnly, ItemList<CustomColumnSpec> customColumns) {
			ColumnMetadata columns = new ColumnMetadata();
			// An option of 2 or more reads columns through connection.x. Lower options go through
			// connection.u with request options, and ShowAPICallColumn sets one more flag.
			if (option >= 2) {
				try {
					columns = this.connection.x(catalogName, schemaName, tableName);
				}
				catch (Exception ex) {
					// The error is handed to connection.tY with the value 1 instead of being
					// thrown, so a bad table name yields an empty column list.
					this.connection.tY(ErrorTextHelper.MessageOf(ex), 1);
				}
			} else {
				ColumnRequestOptions requestOptions = new ColumnRequestOptions();
				requestOptions.b = true;
				requestOptions.O = false;
				requestOptions.U = true;
				if (this.connection.tp("ShowAPICallColumn", false)) {
					requestOptions.V = true;
				}
				try {
					EvdeFen.Sql.ColumnInfo[] array = this.connection.u(catalogName, schemaName, tableName, requestOptions);
					columns = new ColumnMetadata(array);
				}
				catch (Exception ex) {
					this.connection.tY(ErrorTextHelper.MessageOf(ex), 1);
				}
			}
			// Each stored pattern is applied only when Strings.pD returns true for it, in the same
			// way as in ListTables.
			if (Strings.pD(this.schemaPattern, null) && this.schemaPattern != null) {
				columns.C(5, this.schemaPattern, "SchemaName");
			}
			if (Strings.pD(this.tablePattern, null) && this.tablePattern != null) {
				columns.C(5, this.tablePattern, "TableName");
			}
			if (Strings.pD(this.columnPattern, null) && this.columnPattern != null) {
				columns.C(5, this.columnPattern, "ColumnName");
			}
			// The pseudo columns allowed for this table come from the PseudoColumns connection
			// property.
			String connectionProperty = this.connection.GetConnectionProperty("PseudoColumns");
			var pseudoColumnList = ColumnDefinitionFactory.b(connectionProperty, tableName);
			var result = new ItemList<ResultRow>();
			for (int index = 0; index < columns.x(); index++) {
				ResultRow row = RowFactory.CreateRow();
				var columnInfo = columns.E(index);
				bool isPseudoColumn = Strings.xj(columnInfo.GetExtraInfo("IsPseudoColumn"), false);
				// With pseudoColumnsOnly set, only pseudo columns survive. Otherwise, pseudo
				// columns survive only when ColumnDefinitionFactory.j accepts their name against
				// the list built above, and ordinary columns always pass this check.
				if (pseudoColumnsOnly) {
					if (!isPseudoColumn) {
						continue;
					}
				}
				else {
					if (isPseudoColumn && !ColumnDefinitionFactory.j(pseudoColumnList, columnInfo.GetColumnName())) {
						continue;
					}
				}
				// Option 3 keeps only the positions that the PseudoColumnChecker cast's pL
				// accepts.
				if (option == 3) {
					if (!((PseudoColumnChecker)columns).pL(index)) {
						continue;
					}
				}
				// A plain ColumnName criterion must equal the column's name, ignoring case. A null
				// name keeps every column.
				if (columnName != null && !Strings.EqualsIgnoreCase(columnName, columns.u(index))) {
					continue;
				}
				row.Set("CatalogName", columnInfo.GetCatalogName());
				row.Set("SchemaName", columnInfo.GetSchemaName());
				row.Set("TableName", columnInfo.GetTableName());
				row.Set("ColumnName", columnInfo.GetColumnName());
				int dataType = columnInfo.GetDataType();
				row.Set("DataType", dataType.ToString());
				// The data type extension's name is preferred. The fallback map keyed by the
				// numeric type is used when the extension is absent or returns null or empty.
				String dataTypeName = null;
				if (this.dataTypeExtension != null) {
					dataTypeName = this.dataTypeExtension.GetDataTypeName(columnInfo);
				}
				if (Strings.IsNullOrEmpty(dataTypeName)) {
					dataTypeName = DataTypeNameMap.u(dataType);
				}
				row.Set("DataTypeName", dataTypeName);
				// A size of -1 leaves Length unset. For example, 255 gives "255" and -1 leaves the
				// cell empty. Scale and precision follow the same rule.
				if (columnInfo.GetColumnSize() > -1) {
					row.Set("Length", columnInfo.GetColumnSize() + "");
				}
				if (columnInfo.GetScale() > -1) {
					row.Set("NumericScale", columnInfo.GetScale() + "");
				}
				row.Set("IsNullable", columnInfo.GetIsNullable() + "");
				row.Set("Description", columnInfo.GetDescription());
				row.Set("Ordinal", columnInfo.GetOrdinal() + "");
				row.Set("IsAutoIncrement", columnInfo.GetIsAutoIncrement() + "");
				row.Set("IsGeneratedColumn", columnInfo.GetIsDbGenerated() + "");
				row.Set("IsOwnedByDb", columnInfo.GetIsOwnedByDB() + "");
				row.Set("IsReadOnly", columnInfo.GetIsReadonly() + "");
				row.Set("IsKey", columnInfo.GetIsKey() + "");
				// PrimaryKeyName is copied from extra info only for key columns.
				if (columnInfo.GetIsKey()) {
					row.Set("PrimaryKeyName", columnInfo.GetExtraInfo("PrimaryKeyName"));
				}
				// IsArray and IsPseudoColumn are always written as lowercase "true" or "false",
				// unlike the concatenated booleans above.
				bool isArray = Strings.xj(columnInfo.GetExtraInfo("IsArray"), false);
				row.Set("IsArray", (!isArray) ? "false" : "true");
				row.Set("IsPseudoColumn", (!isPseudoColumn) ? "false" : "true");
				if (columnInfo.GetPrecision() > -1) {
					row.Set("NumericPrecision", columnInfo.GetPrecision() + "");
				}
				// Custom specs add columns filled from the column's extra info under each spec's
				// key.
				if (customColumns != null) {
					foreach (var customColumn in customColumns) {
						row.Set(customColumn.ColumnName, columnInfo.GetExtraInfo(customColumn.ExtraInfoKey));
					}
				}
				row.Set("IsHidden", columnInfo.GetIsHidden() + "");
				// Under option 3, IsKey is rewritten as "true" and IsForeignKey as "false", after
				// the general values were set.
				if (option == 3) {
					row.Set("IsKey", "true");
					row.Set("IsForeignKey", "false");
				}
				result.Add(row);
			}
			return result;	
		}
		/// <summary>
		/// Option 4 lists imported foreign keys only, and option 3 lists primary keys only. Any
		/// other option lists primary keys followed by imported foreign keys.
		/// </summary>
		private ItemList<ResultRow> ListKeyColumns(String catalogName, String schemaName, String tableName, String columnName, int option, bool pseudoColumnsOnly, ItemList<CustomColumnSpec> customColumns) {
			ItemList<ResultRow> rows;
			if (option == 4) {
				rows = this.ListForeignKeys(catalogName, schemaName, tableName, columnName, 5, pseudoColumnsOnly, customColumns);
			} else if (option == 3) {
				rows = this.ListPrimaryKeys(catalogName, schemaName, tableName);
			} else {
				rows = this.ListPrimaryKeys(catalogName, schemaName, tableName);
				// Foreign key rows are appended after the primary key rows in a single list.
				rows.C(this.ListForeignKeys(catalogName, schemaName, tableName, columnName, 5, pseudoColumnsOnly, customColumns));
			}
			return rows;
		}
		/// <summary>
		/// Reads every column of the table and keeps those marked as key, in their original order.
		/// Unlike the other lookups here, an exception from the column read is not caught.
		/// </summary>
		private ItemList<ResultRow> ListPrimaryKeys(String catalogName, String schemaName, String tableName) {
			ColumnMetadata allColumns = this.connection.x(catalogName, schemaName, tableName);
			ColumnMetadata keyColumns = new ColumnMetadata();
			EvdeFen.Sql.ColumnInfo[] list = allColumns.F();
			for (int index = 0; index < list.Length; index++) { 
				var columnInfo = list[index];
				if (columnInfo.GetIsKey()) {
					keyColumns.j(columnInfo);
				}
			}
			return FacebookMetadataAccess.CreatePrimaryKeyRows(keyColumns.F());
		}
		/// <summary>
		/// Option 6 requests exported keys and tags the rows FOREIGNKEY_TYPE_EXPORT. Every other
		/// option requests imported keys. A failed lookup is reported to the session and leaves an
		/// empty array, so it produces no rows.
		/// </summary>
		private ItemList<ResultRow> ListForeignKeys(String catalogName, String schemaName, String tableName, String columnName, int option, bool pseudoColumnsOnly, ItemList<CustomColumnSpec> customColumns) {
			ForeignKeyInfo[] array = new ForeignKeyInfo[0];
			// The last argument passed to connection.b is 2 for this export branch and 1 for the
			// import branch below.
			if (option == 6) {
				try {
					array = this.connection.b(catalogName, schemaName, tableName, 2);
				}
				catch (Exception ex) {
					this.connection.tY(ErrorTextHelper.MessageOf(ex), 1);
				}
				return this.CreateForeignKeyRows(array, "FOREIGNKEY_TYPE_EXPORT");
			}
			try {
				array = this.connection.b(catalogName, schemaName, tableName, 1);
			}
			catch (Exception ex) {
				this.connection.tY(ErrorTextHelper.MessageOf(ex), 1);
			}
			return this.CreateForeignKeyRows(array, "FOREIGNKEY_TYPE_IMPORT");
		}
		/// <summary>
		/// Lists procedures for the catalog, schema and name. The stored schema and procedure
		/// patterns are applied as in ListTables, and a non-empty ProcedureType value is applied
		/// the same way on ProcedureType.
		/// </summary>
		private ItemList<ResultRow> ListProcedures(String catalogName, String schemaName, String procedureName, String procedureType) {
			ProcedureInfoList procedures = this.connection.k(catalogName, schemaName, procedureName, false);
			if (Strings.pD(this.schemaPattern, null) && this.schemaPattern != null) {
				procedures.C(5, this.schemaPattern, "SchemaName");
			}
			if (Strings.pD(this.procedurePattern, null) && this.procedurePattern != null) {
				procedures.C(5, this.procedurePattern, "ProcedureName");
			}
			// An empty or missing procedure type leaves the list unchanged.
			if (!Strings.IsNullOrEmpty(procedureType)) {
				procedures.C(5, procedureType, "ProcedureType");
			}
			var result = new ItemList<ResultRow>();
			for (int index = 0; index < procedures.x(); index++) {
				var row = RowFactory.CreateRow();
				var spInfo = procedures.V(index);
				row.Set("CatalogName", spInfo.GetCatalogName());
				row.Set("SchemaName", spInfo.GetSchemaName());
				row.Set("ProcedureName", spInfo.GetProcedureName());
				row.Set("Description", spInfo.GetDescription());
				row.Set("ProcedureType", spInfo.GetProcedureType());
				result.Add(row);
			}
			return result;
		}
		/// <summary>
		/// Lists the parameters of matching procedures. The stored schema, procedure and column
		/// patterns are applied, and then a non-empty ColumnName value is applied on ColumnName.
		/// </summary>
		private ItemList<ResultRow> ListProcedureParameters(String catalogName, String schemaName, String procedureName, String parameterName) {
			ProcedureParameterList procedureParameters = this.connection.W(catalogName, schemaName, procedureName);
			if (Strings.pD(this.schemaPattern, null) && this.schemaPattern != null) {
				procedureParameters.C(5, this.schemaPattern, "SchemaName");
			}
			if (Strings.pD(this.procedurePattern, null) && this.procedurePattern != null) {
				procedureParameters.C(5, this.procedurePattern, "ProcedureName");
			}
			if (Strings.pD(this.columnPattern, null) && this.columnPattern != null) {
				procedureParameters.C(5, this.columnPattern, "ColumnName");
			}
			if (!Strings.IsNullOrEmpty(parameterName)) {
				procedureParameters.C(5, parameterName, "ColumnName");
			}
			var result = new ItemList<ResultRow>();
			for (int index = 0; index < procedureParameters.x(); index++) {
				var row = RowFactory.CreateRow();
				var spParameterInfo = procedureParameters.G(index);
				row.Set("CatalogName", spParameterInfo.GetCatalogName());
				row.Set("SchemaName", spParameterInfo.GetSchemaName());
				row.Set("ProcedureName", spParameterInfo.GetProcedureName());
				row.Set("ColumnName", spParameterInfo.GetParameterName());
				// Direction, DataType, precision, length and scale are written as concatenated
				// strings. The scale goes under NumbericScale, matching the column name declared
				// in GetProcedureParametersMetadata.
				row.Set("Direction", spParameterInfo.GetParamType() + "");
				row.Set("DataType", spParameterInfo.GetDataType() + "");
				row.Set("DataTypeName", spParameterInfo.GetDataTypeName());
				row.Set("NumericPrecision", spParameterInfo.GetPrecision() + "");
				row.Set("Length", spParameterInfo.GetColumnSize() + "");
				row.Set("NumbericScale", spParameterInfo.GetScale() + "");
				row.Set("IsNullable", spParameterInfo.GetIsNullable() + "");
				row.Set("IsRequired", spParameterInfo.GetIsRequired() + "");
				bool isArray = Strings.xj(spParameterInfo.GetExtraInfo("IsArray"), false);
				row.Set("IsArray", (!isArray) ? "false" : "true");
				row.Set("Description", spParameterInfo.GetDescription());
				row.Set("Ordinal", spParameterInfo.GetOrdinal() + "");
				result.Add(row);
			}
			return result;
		}
		/// <summary>
		/// Builds one row per status that ReplicateStatusReader.q returns for the connection id and
		/// query id.
		/// </summary>
		private ItemList<ResultRow> ListQueryStats(String connectionId, String id) {
			var result = new ItemList<ResultRow>();
			ReplicateStatus[] list = ReplicateStatusReader.q(connectionId, id);
			foreach (var status in list) {
				result.Add(FacebookMetadataAccess.CreateQueryStatsRow(status));
			}
			return result;
		}
		/// <summary>
		/// Parses the optional replicate query into a statement, then walks replicateInfo while its
		/// b() returns true, writing one row per step. With no query, the statement passed on is
		/// null.
		/// </summary>
		private ItemList<ResultRow> ListSyncStatus(String replicateQuery) {
			var result = new ItemList<ResultRow>();
			SqlReplicateStatement statement = null;
			if (!Strings.IsNullOrEmpty(replicateQuery)) {
				SqlParser parser = SqlParser.Parse(replicateQuery);
				statement = parser.GetReplicate();
			}
			ReplicateInfo replicateInfo = ReplicateInfo.d(this.connection, this.connection.sJ());
			replicateInfo.C(statement);
			while (replicateInfo.b()) {
				var row = RowFactory.CreateRow();
				row.Set("ReplicateId", replicateInfo.LL());
				row.Set("Query", replicateInfo.G());
				row.Set("Source", replicateInfo.F());
				row.Set("Destination", replicateInfo.V());
				row.Set("Other", replicateInfo.Lb());
				if (replicateInfo.H() != null) {
					// The modification and run times are formatted as "yyyy-MM-dd'T'HH:mm:ssZ" and
					// set only when present, so a missing time leaves the cell unset.
					row.Set("LastModTime", replicateInfo.H().id("yyyy-MM-dd'T'HH:mm:ssZ"));
				}
				if (replicateInfo.q() != null) {
					row.Set("LastRunTime", replicateInfo.q().id("yyyy-MM-dd'T'HH:mm:ssZ"));
				}
				// AffectedRows is always written, concatenated into a string.
				row.Set("AffectedRows", replicateInfo.T() + "");
				if (replicateInfo.N() != null) {
					row.Set("Info", replicateInfo.N());
				}
				if (replicateInfo.W() != null) {
					row.Set("Status", replicateInfo.W());
				}
				result.Add(row);
			}
			return result;
		}
		/// <summary>
		/// Writes status.c to Id, T to ConnectionId, s to Sql, g to IsRunning as lowercase "true"
		/// or "false", y to StartTime and j to AffectedRows.
		/// </summary>
		private static ResultRow CreateQueryStatsRow(ReplicateStatus status) {
			var row = RowFactory.CreateRow();
			row.Set("Id", status.c);
			row.Set("ConnectionId", status.T);
			row.Set("Sql", status.s);
			row.Set("IsRunning", (!status.g) ? "false" : "true");
			// StartTime uses "yyyy-MM-dd HH:mm:ss", a different layout from the sync status times,
			// and is null when y is null.
			row.Set("StartTime", (status.y != null) ? status.y.id("yyyy-MM-dd HH:mm:ss") : null);
			row.Set("AffectedRows", status.j + "");
			return row;
		}
		/// <summary>
		/// Each Get*Metadata method builds its static list once under syncRoot. Ordinals count from
		/// 0 in declaration order, so columns must be added in the order their rows are filled.
		/// Every call returns a new ColumnMetadata over the cached list.
		/// </summary>
		private ColumnMetadata GetCatalogsMetadata() {
			lock (syncRoot) {
				if (catalogsMetadata == null) {
					catalogsMetadata = new ItemList<EvdeFen.Sql.ColumnInfo>();
					int ordinal = 0;
					catalogsMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_catalogs", "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					// Catalog custom specs are loaded here, inside the lock, so ListCatalogs sees
					// them once GetColumns has been called.
					FacebookMetadataAccess.EnsureCustomCatalogSpecs();
					if (FacebookMetadataAccess.customCatalogSpecs != null) {
						foreach (var customColumn in FacebookMetadataAccess.customCatalogSpecs) {
							catalogsMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_catalogs", customColumn.ColumnName, "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
						}
					}
				}
			}
			return new ColumnMetadata(catalogsMetadata.x(typeof(EvdeFen.Sql.ColumnInfo)));
		}
		/// <summary>
		/// Two columns, CatalogName and SchemaName, matching what ListSchemas writes.
		/// </summary>
		private ColumnMetadata GetSchemasMetadata() {
			lock (syncRoot) {
				if (schemasMetadata == null) {
					schemasMetadata = new ItemList<EvdeFen.Sql.ColumnInfo>();
					int ordinal = 0;
					schemasMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_schemas", "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					schemasMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_schemas", "SchemaName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				}
			}
			return new ColumnMetadata(schemasMetadata.x(typeof(EvdeFen.Sql.ColumnInfo)));
		}
		/// <summary>
		/// Declares six fixed columns, then every custom table spec followed by every custom view
		/// spec. It also builds tablesViewsColumnIndex, which ListTablesViews needs for its
		/// positional rows.
		/// </summary>
		private ColumnMetadata GetTablesViewsMetadata() {
			lock (syncRoot) {
				if (tablesViewsMetadata == null) {
					tablesViewsMetadata = new ItemList<EvdeFen.Sql.ColumnInfo>();
					int ordinal = 0;
					tablesViewsMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_tablesviews", "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					tablesViewsMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_tablesviews", "SchemaName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					tablesViewsMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_tablesviews", "TableName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					tablesViewsMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_tablesviews", "TableType", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					tablesViewsMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_tablesviews", "Description", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					tablesViewsMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_tablesviews", "IsUpdateable", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
					// The merged list is assigned only while this cache is being built, so it is
					// computed at most once per process.
					FacebookMetadataAccess.customTablesViewsSpecs = FacebookMetadataAccess.MergeTableAndViewSpecs();
					if (FacebookMetadataAccess.customTablesViewsSpecs != null) {
						foreach (var customColumn in FacebookMetadataAccess.customTablesViewsSpecs) {
							tablesViewsMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_tablesviews", customColumn.ColumnName, "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
						}
					}
					// The loop runs up to the final ordinal, which indexes every column, custom
					// ones included.
					FacebookMetadataAccess.tablesViewsColumnIndex = new NameValueTable();
					for (int index = 0; index < ordinal; index++) {
						FacebookMetadataAccess.tablesViewsColumnIndex.O(tablesViewsMetadata.RK(index).GetColumnName().ToLower(), index);
					}
				}
			}
			return new ColumnMetadata(tablesViewsMetadata.x(typeof(EvdeFen.Sql.ColumnInfo)));
		}
		/// <summary>
		/// Five fixed columns, then one string column per custom table spec. Loading the specs here
		/// is what gives ListTables its customTableSpecs.
		/// </summary>
		private ColumnMetadata GetTablesMetadata() {
			lock (syncRoot) {
				if (tablesMetadata == null) {
					tablesMetadata = new ItemList<EvdeFen.Sql.ColumnInfo>();
					int ordinal = 0;
					tablesMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_tables", "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					tablesMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_tables", "SchemaName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					tablesMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_tables", "TableName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					tablesMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_tables", "TableType", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					tablesMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_tables", "Description", "512", ordinal++, "string", false, true, "true", "", "", "", false, null, false));
					FacebookMetadataAccess.EnsureCustomTableSpecs();
					if (FacebookMetadataAccess.customTableSpecs != null) {
						foreach (var customColumn in FacebookMetadataAccess.customTableSpecs) {
							tablesMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_tables", customColumn.ColumnName, "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
						}
					}
				}
			}
			return new ColumnMetadata(tablesMetadata.x(typeof(EvdeFen.Sql.ColumnInfo)));
		}
		/// <summary>
		/// Six fixed columns, including IsUpdateable, then the custom view specs. ListViews reads
		/// the same spec list.
		/// </summary>
		private ColumnMetadata GetViewsMetadata() {
			lock (syncRoot) {
				if (viewsMetadata == null) {
					viewsMetadata = new ItemList<EvdeFen.Sql.ColumnInfo>();
					int ordinal = 0;
					viewsMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_views", "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					viewsMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_views", "SchemaName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					viewsMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_views", "TableName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					viewsMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_views", "TableType", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					viewsMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_views", "Description", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					viewsMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_views", "IsUpdateable", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
					FacebookMetadataAccess.EnsureCustomViewSpecs();
					if (FacebookMetadataAccess.customViewSpecs != null) {
						foreach (var customColumn in FacebookMetadataAccess.customViewSpecs) {
							viewsMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_views", customColumn.ColumnName, "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
						}
					}
				}
			}
			return new ColumnMetadata(viewsMetadata.x(typeof(EvdeFen.Sql.ColumnInfo)));
		}
		/// <summary>
		/// Ten string columns, one per default value that ListInformation writes.
		/// </summary>
		private ColumnMetadata GetInformationMetadata() {
			lock (syncRoot) {
				if (informationMetadata == null) {
					informationMetadata = new ItemList<EvdeFen.Sql.ColumnInfo>();
					int ordinal = 0;
					informationMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_information", "Product", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					informationMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_information", "Version", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					informationMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_information", "Datasource", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					informationMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_information", "NodeId", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					informationMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_information", "HelpURL", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					informationMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_information", "License", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					informationMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_information", "Location", "4096", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					informationMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_information", "Environment", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					informationMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_information", "DataSyncVersion", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					informationMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_information", "DataSyncCategory", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				}
			}
			return new ColumnMetadata(informationMetadata.x(typeof(EvdeFen.Sql.ColumnInfo)));
		}
		/// <summary>
		/// The shared layout from AddColumnListColumns, followed by the custom table-column specs
		/// that ListColumns fills for sys_tablecolumns.
		/// </summary>
		private ColumnMetadata GetTableColumnsMetadata() {
			lock (syncRoot) {
				if (tableColumnsMetadata == null) {
					tableColumnsMetadata = new ItemList<EvdeFen.Sql.ColumnInfo>();
					FacebookMetadataAccess.EnsureCustomTableColumnSpecs();
					FacebookMetadataAccess.AddColumnListColumns(tableColumnsMetadata, "EvdeFen", "Facebook", "sys_tablecolumns", FacebookMetadataAccess.customTableColumnSpecs);
				}
			}
			return new ColumnMetadata(tableColumnsMetadata.x(typeof(EvdeFen.Sql.ColumnInfo)));
		}
		/// <summary>
		/// The same shared layout, with the custom view-column specs used for sys_viewcolumns.
		/// </summary>
		private ColumnMetadata GetViewColumnsMetadata() {
			lock (syncRoot) {
				if (viewColumnsMetadata == null) {
					viewColumnsMetadata = new ItemList<EvdeFen.Sql.ColumnInfo>();
					FacebookMetadataAccess.EnsureCustomViewColumnSpecs();
					FacebookMetadataAccess.AddColumnListColumns(viewColumnsMetadata, "EvdeFen", "Facebook", "sys_viewcolumns", FacebookMetadataAccess.customViewColumnSpecs);
				}
			}
			return new ColumnMetadata(viewColumnsMetadata.x(typeof(EvdeFen.Sql.ColumnInfo)));
		}
		/// <summary>
		/// Appends the column list shared by sys_tablecolumns and sys_viewcolumns, with ordinals
		/// counted from 0, followed by one string column per custom spec.
		/// </summary>
		private static void AddColumnListColumns(ItemList<EvdeFen.Sql.ColumnInfo> list, string catalog, string schema, string table, ItemList<CustomColumnSpec> customColumns) {
			int ordinal = 0;
			list.Add(ColumnDefinitionFactory.p(catalog, schema, table, "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
			list.Add(ColumnDefinitionFactory.p(catalog, schema, table, "SchemaName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
			list.Add(ColumnDefinitionFactory.p(catalog, schema, table, "TableName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
			list.Add(ColumnDefinitionFactory.p(catalog, schema, table, "ColumnName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
			list.Add(ColumnDefinitionFactory.p(catalog, schema, table, "DataType", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
			list.Add(ColumnDefinitionFactory.p(catalog, schema, table, "DataTypeName", "32", ordinal++, "string", false, true, null, "", "", "", false, null, false));
			list.Add(ColumnDefinitionFactory.p(catalog, schema, table, "Length", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
			list.Add(ColumnDefinitionFactory.p(catalog, schema, table, "NumericScale", "5", ordinal++, "int", false, true, null, "", "", "", false, null, false));
			list.Add(ColumnDefinitionFactory.p(catalog, schema, table, "IsNullable", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
			list.Add(ColumnDefinitionFactory.p(catalog, schema, table, "Description", "1024", ordinal++, "string", false, true, null, "", "", "", false, null, false));
			list.Add(ColumnDefinitionFactory.p(catalog, schema, table, "Ordinal", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
			list.Add(ColumnDefinitionFactory.p(catalog, schema, table, "IsAutoIncrement", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
			list.Add(ColumnDefinitionFactory.p(catalog, schema, table, "IsGeneratedColumn", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
			list.Add(ColumnDefinitionFactory.p(catalog, schema, table, "IsReadOnly", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
			list.Add(ColumnDefinitionFactory.p(catalog, schema, table, "IsKey", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
			list.Add(ColumnDefinitionFactory.p(catalog, schema, table, "NumericPrecision", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
			list.Add(ColumnDefinitionFactory.p(catalog, schema, table, "IsHidden", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
			list.Add(ColumnDefinitionFactory.p(catalog, schema, table, "IsArray", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
			// Only IsPseudoColumn is built through ColumnDefinitionFactory.q, with extra info
			// IsPseudoColumn set to "true". This is the same extra-info key that ListColumns reads
			// from each listed column.
			NameValueTable extraInfo = new NameValueTable();
			extraInfo.O("IsPseudoColumn", "true");
			list.Add(ColumnDefinitionFactory.q(catalog, schema, table, "IsPseudoColumn", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false, false, null, extraInfo));
			if (customColumns != null) {
				foreach (var customColumn in customColumns) {
					list.Add(ColumnDefinitionFactory.p(catalog, schema, table, customColumn.ColumnName, "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				}
			}
		}
		/// <summary>
		/// Id, Batch, Operation and Message, the four cells ListIdentity writes.
		/// </summary>
		private ColumnMetadata GetIdentityMetadata() {
			lock (syncRoot) {
				if (identityMetadata == null) {
					identityMetadata = new ItemList<EvdeFen.Sql.ColumnInfo>();
					int ordinal = 0;
					identityMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_identity", "Id", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					identityMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_identity", "Batch", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					identityMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_identity", "Operation", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					identityMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_identity", "Message", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				}
			}
			return new ColumnMetadata(identityMetadata.x(typeof(EvdeFen.Sql.ColumnInfo)));
		}
		/// <summary>
		/// Ten columns matching the cells ListIndexes writes, including Ordinal_Position.
		/// </summary>
		private ColumnMetadata GetIndexesMetadata() {
			lock (syncRoot) {
				if (indexesMetadata == null) {
					indexesMetadata = new ItemList<EvdeFen.Sql.ColumnInfo>();
					int ordinal = 0;
					indexesMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_indexes", "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					indexesMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_indexes", "SchemaName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					indexesMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_indexes", "TableName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					indexesMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_indexes", "IndexName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					indexesMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_indexes", "ColumnName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					indexesMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_indexes", "IsUnique", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
					indexesMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_indexes", "IsPrimary", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
					indexesMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_indexes", "Type", "12", ordinal++, "short", false, true, null, "", "", "", false, null, false));
					indexesMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_indexes", "SortOrder", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					indexesMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_indexes", "Ordinal_Position", "12", ordinal++, "short", false, true, null, "", "", "", false, null, false));
				}
			}
			return new ColumnMetadata(indexesMetadata.x(typeof(EvdeFen.Sql.ColumnInfo)));
		}
		/// <summary>
		/// Five columns matching the cells ListProcedures writes.
		/// </summary>
		private ColumnMetadata GetProceduresMetadata() {
			lock (syncRoot) {
				if (proceduresMetadata == null) {
					proceduresMetadata = new ItemList<EvdeFen.Sql.ColumnInfo>();
					int ordinal = 0;
					proceduresMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_procedures", "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					proceduresMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_procedures", "SchemaName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					proceduresMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_procedures", "ProcedureName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					proceduresMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_procedures", "Description", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					proceduresMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_procedures", "ProcedureType", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				}
			}
			return new ColumnMetadata(proceduresMetadata.x(typeof(EvdeFen.Sql.ColumnInfo)));
		}
		/// <summary>
		/// Fifteen columns matching ListProcedureParameters, including the NumbericScale name that
		/// method writes to.
		/// </summary>
		private ColumnMetadata GetProcedureParametersMetadata() {
			lock (syncRoot) {
				if (procedureParametersMetadata == null) {
					procedureParametersMetadata = new ItemList<EvdeFen.Sql.ColumnInfo>();
					int ordinal = 0;
					procedureParametersMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_procedureparameters", "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					procedureParametersMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_procedureparameters", "SchemaName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					procedureParametersMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_procedureparameters", "ProcedureName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					procedureParametersMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_procedureparameters", "ColumnName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					procedureParametersMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_procedureparameters", "Direction", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
					procedureParametersMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_procedureparameters", "DataType", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
					procedureParametersMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_procedureparameters", "DataTypeName", "32", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					procedureParametersMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_procedureparameters", "NumericPrecision", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
					procedureParametersMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_procedureparameters", "Length", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
					procedureParametersMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_procedureparameters", "NumbericScale", "5", ordinal++, "int", false, true, null, "", "", "", false, null, false));
					procedureParametersMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_procedureparameters", "IsNullable", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
					procedureParametersMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_procedureparameters", "IsRequired", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
					procedureParametersMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_procedureparameters", "IsArray", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
					procedureParametersMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_procedureparameters", "Description", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					procedureParametersMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_procedureparameters", "Ordinal", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
				}
			}
			return new ColumnMetadata(procedureParametersMetadata.x(typeof(EvdeFen.Sql.ColumnInfo)));
		}
		/// <summary>
		/// Twelve columns shared by primary and foreign key rows. Primary key rows leave the
		/// referenced columns unset.
		/// </summary>
		private ColumnMetadata GetKeyColumnsMetadata() {
			lock (syncRoot) {
				if (keyColumnsMetadata == null) {
					keyColumnsMetadata = new ItemList<EvdeFen.Sql.ColumnInfo>();
					int ordinal = 0;
					keyColumnsMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_keycolumns", "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					keyColumnsMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_keycolumns", "SchemaName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					keyColumnsMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_keycolumns", "TableName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					keyColumnsMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_keycolumns", "ColumnName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					keyColumnsMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_keycolumns", "IsKey", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
					keyColumnsMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_keycolumns", "IsForeignKey", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
					keyColumnsMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_keycolumns", "PrimaryKeyName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					keyColumnsMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_keycolumns", "ForeignKeyName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					keyColumnsMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_keycolumns", "ReferencedCatalogName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					keyColumnsMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_keycolumns", "ReferencedSchemaName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					keyColumnsMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_keycolumns", "ReferencedTableName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					keyColumnsMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_keycolumns", "ReferencedColumnName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				}
			}
			return new ColumnMetadata(keyColumnsMetadata.x(typeof(EvdeFen.Sql.ColumnInfo)));
		}
		/// <summary>
		/// Declares the same twelve columns in the same order as GetKeyColumnsMetadata.
		/// </summary>
		private ColumnMetadata GetForeignKeysMetadata() {
			lock (syncRoot) {
				if (foreignKeysMetadata == null) {
					foreignKeysMetadata = new ItemList<EvdeFen.Sql.ColumnInfo>();
					int ordinal = 0;
					foreignKeysMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_keycolumns", "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					foreignKeysMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_keycolumns", "SchemaName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					foreignKeysMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_keycolumns", "TableName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					foreignKeysMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_keycolumns", "ColumnName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					foreignKeysMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_keycolumns", "IsKey", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
					foreignKeysMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_keycolumns", "IsForeignKey", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
					foreignKeysMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_keycolumns", "PrimaryKeyName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					foreignKeysMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_keycolumns", "ForeignKeyName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					foreignKeysMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_keycolumns", "ReferencedCatalogName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					foreignKeysMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_keycolumns", "ReferencedSchemaName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					foreignKeysMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_keycolumns", "ReferencedTableName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					foreignKeysMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_keycolumns", "ReferencedColumnName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				}
			}
			return new ColumnMetadata(foreignKeysMetadata.x(typeof(EvdeFen.Sql.ColumnInfo)));
		}
		/// <summary>
		/// Ten columns, whose order the _persist_ rows built in ExecuteQuery follow.
		/// </summary>
		private ColumnMetadata GetConnectionPropsMetadata() {
			lock (syncRoot) {
				if (connectionPropsMetadata == null) {
					connectionPropsMetadata = new ItemList<EvdeFen.Sql.ColumnInfo>();
					int ordinal = 0;
					connectionPropsMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_connection_props", "Name", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					connectionPropsMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_connection_props", "ShortDescription", "2000", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					connectionPropsMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_connection_props", "Type", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					connectionPropsMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_connection_props", "Values", "2000", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					connectionPropsMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_connection_props", "Default", "2000", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					connectionPropsMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_connection_props", "Category", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					connectionPropsMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_connection_props", "Required", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
					connectionPropsMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_connection_props", "Value", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					connectionPropsMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_connection_props", "IsSessionProperty", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					connectionPropsMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_connection_props", "IsSensitive", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				}
			}
			return new ColumnMetadata(connectionPropsMetadata.x(typeof(EvdeFen.Sql.ColumnInfo)));
		}
		/// <summary>
		/// NAME and VALUE, the two cells CreateSqlInfoRow writes.
		/// </summary>
		private ColumnMetadata GetSqlInfoMetadata() {
			lock (syncRoot) {
				if (sqlInfoMetadata == null) {
					sqlInfoMetadata = new ItemList<EvdeFen.Sql.ColumnInfo>();
					int ordinal = 0;
					sqlInfoMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_sqlinfo", "NAME", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					sqlInfoMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_sqlinfo", "VALUE", "2000", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				}
			}
			return new ColumnMetadata(sqlInfoMetadata.x(typeof(EvdeFen.Sql.ColumnInfo)));
		}
		/// <summary>
		/// Six columns, the same ones CreateQueryStatsRow fills.
		/// </summary>
		private ColumnMetadata GetQueryStatsMetadata() {
			lock (syncRoot) {
				if (queryStatsMetadata == null) {
					queryStatsMetadata = new ItemList<EvdeFen.Sql.ColumnInfo>();
					int ordinal = 0;
					queryStatsMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_querystats", "Id", "255", ordinal++, "string", true, true, null, "", "", "", false, null, false));
					queryStatsMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_querystats", "ConnectionId", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					queryStatsMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_querystats", "Sql", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					queryStatsMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_querystats", "StartTime", "255", ordinal++, "timestamp", false, true, null, "", "", "", false, null, false));
					queryStatsMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_querystats", "IsRunning", "3", ordinal++, "boolean", false, false, null, "", "", "", false, null, false));
					queryStatsMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_querystats", "AffectedRows", "255", ordinal++, "long", false, false, null, "", "", "", false, null, false));
				}
			}
			return new ColumnMetadata(queryStatsMetadata.x(typeof(EvdeFen.Sql.ColumnInfo)));
		}
		/// <summary>
		/// Ten columns. Other is declared last here, although ListSyncStatus sets it by name.
		/// </summary>
		private ColumnMetadata GetSyncStatusMetadata() {
			lock (syncRoot) {
				if (syncStatusMetadata == null) {
					syncStatusMetadata = new ItemList<EvdeFen.Sql.ColumnInfo>();
					int ordinal = 0;
					syncStatusMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_syncstatus", "ReplicateId", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					syncStatusMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_syncstatus", "Source", "4000", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					syncStatusMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_syncstatus", "Destination", "4000", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					syncStatusMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_syncstatus", "Query", "4000", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					syncStatusMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_syncstatus", "LastModTime", "255", ordinal++, "timestamp", false, true, null, "", "", "", false, null, false));
					syncStatusMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_syncstatus", "LastRunTime", "255", ordinal++, "timestamp", false, true, null, "", "", "", false, null, false));
					syncStatusMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_syncstatus", "Status", "255", ordinal++, "string", false, false, null, "", "", "", false, null, false));
					syncStatusMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_syncstatus", "Info", "255", ordinal++, "string", false, false, null, "", "", "", false, null, false));
					syncStatusMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_syncstatus", "AffectedRows", "255", ordinal++, "long", false, false, null, "", "", "", false, null, false));
					syncStatusMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_syncstatus", "Other", "4000", ordinal++, "string", true, true, null, "", "", "", false, null, false));
				}
			}
			return new ColumnMetadata(syncStatusMetadata.x(typeof(EvdeFen.Sql.ColumnInfo)));
		}
		/// <summary>
		/// Name and Value, the two cells CreateOptionRow writes.
		/// </summary>
		private ColumnMetadata GetOptionsMetadata() {
			lock (syncRoot) {
				if (optionsMetadata == null) {
					optionsMetadata = new ItemList<EvdeFen.Sql.ColumnInfo>();
					int ordinal = 0;
					optionsMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_options", "Name", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					optionsMetadata.Add(ColumnDefinitionFactory.p("EvdeFen", "Facebook", "sys_options", "Value", "2000", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				}
			}
			return new ColumnMetadata(optionsMetadata.x(typeof(EvdeFen.Sql.ColumnInfo)));
		}
		/// <summary>
		/// Returns the name of the first column marked as key, in the column order the connection
		/// returns. It returns "" when the table is null, no column is a key, or the lookup throws.
		/// </summary>
		public static String GetFirstKeyColumnName(SqlTable sqlTable, IDataConnection dataConnection) {
			String empty = "";
			try {
				if (sqlTable != null) {
					EvdeFen.Sql.ColumnInfo[] columns = dataConnection.GetColumns(sqlTable.GetCatalog(), sqlTable.GetSchema(), sqlTable.GetName());
					foreach (EvdeFen.Sql.ColumnInfo columnInfo in columns) {
						if (columnInfo.GetIsKey()) {
							empty = columnInfo.GetColumnName();
							break;
						}
					}
				}
			}
			catch (Exception) {
			}
			return empty;
		}
		/// <summary>
		/// Reads a configuration string array in which each entry has the form column=key. For
		/// example, "Region=regionCode" becomes a spec whose output column is Region and whose
		/// extra-info key is regionCode. A missing setting gives an empty list, never null.
		/// </summary>
		private static ItemList<CustomColumnSpec> ParseCustomColumns(DbOptions option) {
			string[] configAsStringArray = ConnectorConfiguration.optionBuilder.GetConfigAsStringArray(option);
			if (configAsStringArray == null) {
				return new ItemList<CustomColumnSpec>();
			}
			ItemList<CustomColumnSpec> specs = new ItemList<CustomColumnSpec>();
			foreach (string paramValue in configAsStringArray) {
				SqlTokenizer sqlTokenizer = new SqlTokenizer(paramValue);
				try {
					String column = sqlTokenizer.NextToken().Value;
					// Exactly three tokens are expected: a name, "=", and a value. Anything after
					// the value, or a missing "=", raises an exception.
					sqlTokenizer.EnsureNextToken("=");
					String value = sqlTokenizer.NextToken().Value;
					if (!sqlTokenizer.EOF()) {
						throw new FilterException("ParseReference", MessageFormatter.H("CustomizedSysTableOrViewColumns value is invalid.", new Object[0]));
					}
					// An entry with an empty name or an empty value is dropped silently instead of
					// failing.
					if (!(Strings.IsNullOrEmpty(column) || Strings.IsNullOrEmpty(value))) {
						specs.Add(new CustomColumnSpec(column, value));
					}
				}
				catch (Exception e) {
					// Every failure, including the FilterException thrown just above, is rethrown
					// as a FilterException that keeps the original as its inner exception.
					throw new FilterException("", Strings.LT(e), e);
				}
			}
			return specs;
		}
		/// <summary>
		/// Builds one row per foreign key, marked IsKey "false" and IsForeignKey "true", and tags
		/// each row with the given type.
		/// </summary>
		private ItemList<ResultRow> CreateForeignKeyRows(ForeignKeyInfo[] list, String foreignKeyType) {
			var rows = new ItemList<ResultRow>();
			foreach (var foreignKeyInfo in list) {
				var row = RowFactory.CreateRow();
				row.Set("CatalogName", foreignKeyInfo.GetFkCatalogName());
				row.Set("SchemaName", foreignKeyInfo.GetFkSchemaName());
				row.Set("TableName", foreignKeyInfo.GetFkTableName());
				row.Set("ColumnName", foreignKeyInfo.GetFkColumnName());
				row.Set("IsKey", "false");
				row.Set("IsForeignKey", "true");
				row.Set("PrimaryKeyName", foreignKeyInfo.GetPkName());
				row.Set("ForeignKeyName", foreignKeyInfo.GetFkName());
				var pkCatalogName = foreignKeyInfo.GetPkCatalogName();
				// When the key does not name the referenced catalog, the session's catalog is used
				// instead. The schema is filled in the same way.
				row.Set("ReferencedCatalogName", (pkCatalogName != null) ? pkCatalogName : this.connection.GetCatalogName());
				var pkSchemaName = foreignKeyInfo.GetPkSchemaName();
				row.Set("ReferencedSchemaName", (pkSchemaName != null) ? pkSchemaName : this.connection.GetSchemaName());
				row.Set("ReferencedTableName", foreignKeyInfo.GetPkTableName());
				row.Set("ReferencedColumnName", foreignKeyInfo.GetPkColumnName());
				row.Set("ForeignKeyType", foreignKeyType);
				rows.Add(row);
			}
			return rows;
		}
		/// <summary>
		/// Builds one row per key column, marked IsKey "true" and IsForeignKey "false".
		/// PrimaryKeyName is set only when the column's extra info holds a non-empty one.
		/// </summary>
		private static ItemList<ResultRow> CreatePrimaryKeyRows(EvdeFen.Sql.ColumnInfo[] list) {
			var rows = new ItemList<ResultRow>();
			foreach (var columnInformation in list) {
				var row = RowFactory.CreateRow();
				row.Set("CatalogName", columnInformation.GetCatalogName());
				row.Set("SchemaName", columnInformation.GetSchemaName());
				row.Set("TableName", columnInformation.GetTableName());
				row.Set("ColumnName", columnInformation.GetColumnName());
				row.Set("IsKey", "true");
				row.Set("IsForeignKey", "false");
				string primaryKeyName = columnInformation.GetExtraInfo("PrimaryKeyName");
				if (!Strings.IsNullOrEmpty(primaryKeyName)) {
					row.Set("PrimaryKeyName", primaryKeyName);
				}
				rows.Add(row);
			}
			return rows;
		}
		/// <summary>
		/// Keeps the rows whose cell passes the comparison. LIKE is matched through LikeMatcher.E,
		/// and "=" through StringHelper.C. Any other operator matches nothing and gives an empty
		/// list.
		/// </summary>
		private static ItemList<ResultRow> FilterRows(String columnName, String comparison, String value, ItemList<ResultRow> rows) {
			var filtered = new ItemList<ResultRow>();

			foreach (var row in rows) {
				var cellValue = row.GetValue(columnName);
				// Rows with no value in the compared column are always dropped.
				if (cellValue != null) {
					var matches = false;
					if (StringHelper.C(comparison, "LIKE")) {
						matches = LikeMatcher.E(cellValue, Strings.vj(value));
					}
					else if (comparison.Equals("=")) {
						matches = StringHelper.C(cellValue, value);
					}
					if (matches) {
						filtered.Add(row);
					}
				}
			}
			return filtered;
		}
		/// <summary>
		/// Builds every capability row, then narrows them only when the condition is a single
		/// criterion with a column on its left. Any other condition shape returns every row.
		/// Evaluation errors become FilterExceptions.
		/// </summary>
		private ItemList<ResultRow> ListSqlInfo(SqlConditionNode condition, ConnectionSession session) {
			var rows = this.BuildSqlInfoRows(session);
			if (condition is SqlCriteria) {
				SqlCriteria criteria = (SqlCriteria)condition;
				// Requires a column on the left, a non-null operator and a right side. The right
				// side is evaluated to a string before filtering.
				if (criteria.GetLeft() is SqlGeneralColumn && criteria.GetOperatorAsString() != null && criteria.GetRight() != null) {
					try {
						return FacebookMetadataAccess.FilterRows(criteria.GetResolvedLeftName(), criteria.GetOperatorAsString(), criteria.GetRight().Evaluate().GetValueAsString(null), rows);
					}
					catch (Exception ex) {
						throw new FilterException("", ErrorTextHelper.MessageOf(ex), ex);
					}
				}
			}
			return rows;
		}
		/// <summary>
		/// Same filtering rules as ListSqlInfo, applied to the configured option rows.
		/// </summary>
		private static ItemList<ResultRow> ListOptions(SqlConditionNode condition) {
			var rows = FacebookMetadataAccess.BuildOptionRows();
			if (condition is SqlCriteria) {
				SqlCriteria criteria = (SqlCriteria)condition;
				if (criteria.GetLeft() is SqlGeneralColumn && criteria.GetOperatorAsString() != null && criteria.GetRight() != null) {
					try {
						return FacebookMetadataAccess.FilterRows(criteria.GetResolvedLeftName(), criteria.GetOperatorAsString(), criteria.GetRight().Evaluate().GetValueAsString(null), rows);
					}
					catch (Exception ex) {
						throw new FilterException("", ErrorTextHelper.MessageOf(ex), ex);
					}
				}
			}
			return rows;
		}
		/// <summary>
		/// Returns a single row of provider default values, one per column of sys_information.
		/// </summary>
		private ItemList<ResultRow> ListInformation() {
			ItemList<ResultRow> result = new ItemList<ResultRow>();
			var row = RowFactory.CreateRow();
			row.Set("Product", ProviderSettings.GetDefaultValue("Product"));
			row.Set("Version", ProviderSettings.GetDefaultValue("Version"));
			row.Set("Datasource", ProviderSettings.GetDefaultValue("Datasource"));
			row.Set("NodeId", ProviderSettings.GetDefaultValue("NodeId"));
			row.Set("HelpURL", ProviderSettings.GetDefaultValue("HelpURL"));
			row.Set("License", ProviderSettings.GetDefaultValue("License"));
			row.Set("Location", ProviderSettings.GetDefaultValue("Location"));
			row.Set("Environment", ProviderSettings.GetDefaultValue("Environment"));
			row.Set("DataSyncVersion", ProviderSettings.GetDefaultValue("DataSyncVersion"));
			row.Set("DataSyncCategory", ProviderSettings.GetDefaultValue("DataSyncCategory"));
			result.Add(row);
			return result;
		}
		/// <summary>
		/// Produces name and value rows describing the SQL capabilities of the session. Most values
		/// come from feature checks through IsSupported or from connection options with fallbacks.
		/// The rows are added in a fixed order.
		/// </summary>
		private ItemList<ResultRow> BuildSqlInfoRows(ConnectionSession session) {
			var result = new ItemList<ResultRow>();
			string aggregates = "";
			// Without the aggs feature, AGGREGATE_FUNCTIONS is an empty string rather than NO.
			if (this.IsSupported("aggs")) {
				aggregates = "AVG, COUNT, MAX, MIN, SUM, DISTINCT";
			}
			result.Add(FacebookMetadataAccess.CreateSqlInfoRow("AGGREGATE_FUNCTIONS", aggregates));
			result.Add(FacebookMetadataAccess.CreateSqlInfoRow("COUNT", this.IsSupported("count") ? "YES" : "NO"));
			// Quote characters default to "[" and "]" when no option is set.
			result.Add(FacebookMetadataAccess.CreateSqlInfoRow("IDENTIFIER_QUOTE_OPEN_CHAR", connection.ts(DbOptions.IdentifierOpenQuote, "[")));
			result.Add(FacebookMetadataAccess.CreateSqlInfoRow("IDENTIFIER_QUOTE_CLOSE_CHAR", connection.ts(DbOptions.IdentifierCloseQuote, "]")));
			var operators = new TextBuilder();
			// The supported operators are joined with ", ". A null operator array leaves
			// SUPPORTED_OPERATORS empty.
			if (FacebookMetadataAccess.GetSupportedOperators() != null) {
				foreach (var supportedOperator in FacebookMetadataAccess.GetSupportedOperators()) {
					if (operators.W() > 0) {
						operators.Append(", ");
					}
					operators.Append(supportedOperator);
				}
			}
			result.Add(FacebookMetadataAccess.CreateSqlInfoRow("SUPPORTED_OPERATORS", operators.ToString()));
			// With groupby and groupbycollate supported but not groupbynorelation, the result is
			// "EQUALS_SELECT, SQL_GB_COLLATE". Without groupby, it is "NO".
			string groupBy = "NO";
			if (this.IsSupported("groupby")) {
				groupBy = "";
				if (this.IsSupported("groupbynorelation")) {
					groupBy = "NO_RELATION";
				} else {
					groupBy = "EQUALS_SELECT";
				}
				if (this.IsSupported("groupbycollate")) {
					groupBy += ", SQL_GB_COLLATE";
				}
			}
			result.Add(FacebookMetadataAccess.CreateSqlInfoRow("GROUP_BY", groupBy));
			string joinCapabilities = "";
			// The joins feature is checked first, so when both are present the shorter list is
			// reported. OJ_CAPABILITIES and OUTER_JOINS say NO only when neither is present.
			if (this.IsSupported("joins")) {
				joinCapabilities = "LEFT, RIGHT, FULL, INNER";
			} else if (this.IsSupported("joinsfull")) {
				joinCapabilities = "NESTED, LEFT, RIGHT, INNER, NOT_ORDERED, ALL_COMPARISON_OPS";
			}
			result.Add(FacebookMetadataAccess.CreateSqlInfoRow("OJ_CAPABILITIES", ((this.IsSupported("joins") || this.IsSupported("joinsfull")) ? joinCapabilities : "NO")));
			result.Add(FacebookMetadataAccess.CreateSqlInfoRow("OUTER_JOINS", (this.IsSupported("joins") || this.IsSupported("joinsfull")) ? "YES" : "NO"));
			String subqueries = "";
			// Subqueries follow the same rule: subqueries wins over subqueriesfull, and neither
			// gives "NO".
			if (this.IsSupported("subqueries")) {
				subqueries = "COMPARISON, EXISTS, IN";
			}
			else if (this.IsSupported("subqueriesfull")) {
				subqueries = "COMPARISON, EXISTS, IN, CORRELATED_SUBQUERIES, QUANTIFIED";
			}
			result.Add(FacebookMetadataAccess.CreateSqlInfoRow("SUBQUERIES", (this.IsSupported("subqueries") || this.IsSupported("subqueriesfull")) ? subqueries : "NO"));
			// Each function list is normalised, or replaced by a default list when its option is
			// empty.
			result.Add(FacebookMetadataAccess.CreateSqlInfoRow("STRING_FUNCTIONS", FacebookMetadataAccess.NormalizeStringFunctions(connection.sM(DbOptions.StringFunctions))));
			result.Add(FacebookMetadataAccess.CreateSqlInfoRow("NUMERIC_FUNCTIONS", FacebookMetadataAccess.NormalizeNumericFunctions(connection.sM(DbOptions.NumericFunctions))));
			result.Add(FacebookMetadataAccess.CreateSqlInfoRow("TIMEDATE_FUNCTIONS", FacebookMetadataAccess.NormalizeTimeDateFunctions(connection.sM(DbOptions.TimeDateFunctions))));
			result.Add(FacebookMetadataAccess.CreateSqlInfoRow("REPLICATION_SKIP_TABLES", connection.ts(DbOptions.ReplicationSkipTables, null)));
			result.Add(FacebookMetadataAccess.CreateSqlInfoRow("REPLICATION_TIMECHECK_COLUMNS", connection.ts(DbOptions.ReplicationTimeCheckColumns, null)));
			result.Add(FacebookMetadataAccess.CreateSqlInfoRow("IDENTIFIER_PATTERN", connection.ts(DbOptions.IdentifierPattern, null)));
			result.Add(FacebookMetadataAccess.CreateSqlInfoRow("SUPPORT_TRANSACTION", connection.tc(DbOptions.SupportTransaction, false) ? "YES" : "NO"));
			Object configObject = connection.sC(DbOptions.Dialect);
			// A DIALECT row is added only when the option is set and is not a Dialect object, and
			// its value is then cast to String.
			if (configObject != null && !(configObject is Dialect)) {
				result.Add(FacebookMetadataAccess.CreateSqlInfoRow("DIALECT", (String)configObject));
			}
			result.Add(FacebookMetadataAccess.CreateSqlInfoRow("KEY_PROPERTIES", connection.ts(DbOptions.KeyProperties, null)));
			result.Add(FacebookMetadataAccess.CreateSqlInfoRow("SUPPORTS_MULTIPLE_SCHEMAS", connection.tc(DbOptions.SupportsMultipleSchemas, false) ? "YES" : "NO"));
			result.Add(FacebookMetadataAccess.CreateSqlInfoRow("SUPPORTS_MULTIPLE_CATALOGS", connection.tc(DbOptions.SupportsMultipleCatalogs, false) ? "YES" : "NO"));
			result.Add(FacebookMetadataAccess.CreateSqlInfoRow("DataSyncVersion".ToUpper(), ProviderSettings.GetDefaultValue("DataSyncVersion")));
			result.Add(FacebookMetadataAccess.CreateSqlInfoRow("DataSyncCategory".ToUpper(), ProviderSettings.GetDefaultValue("DataSyncCategory")));
			result.Add(FacebookMetadataAccess.CreateSqlInfoRow("SUPPORTSENHANCEDSQL", FacebookMetadataAccess.SupportsEnhancedSql(session) ? "true" : "false"));
			// YES when any of bulkinsert, bulkupdate or bulkdelete is supported.
			result.Add(FacebookMetadataAccess.CreateSqlInfoRow("SUPPORTS_BATCH_OPERATIONS", connection.se("bulkinsert") || connection.se("bulkupdate") || connection.se("bulkdelete") ? "YES" : "NO"));
			result.Add(FacebookMetadataAccess.CreateSqlInfoRow("SQL_CAP", FacebookMetadataAccess.GetSqlCapabilities()));
			result.Add(FacebookMetadataAccess.CreateSqlInfoRow("PREFERRED_CACHE_OPTIONS", (String)connection.GetDbOption(DbOptions.PreferredCacheOptions)));
			result.Add(FacebookMetadataAccess.CreateSqlInfoRow("ENABLE_EF_ADVANCED_QUERY", ConnectorConfiguration.optionBuilder.GetConfigAsBoolean(DbOptions.EnableEFAdvancedQuery, false) ? "YES" : "NO"));
			return result;
		}
		/// <summary>
		/// Walks every DbOptions value and emits a row for each one with a configured value.
		/// Strings, booleans and ints use ToString, so a boolean gives "True" or "False". String
		/// arrays are joined with commas. Values of any other type are skipped.
		/// </summary>
		private static ItemList<ResultRow> BuildOptionRows() {
			var rows = new ItemList<ResultRow>();
			var dbOptions = Enum.GetValues(typeof(DbOptions));
			if (dbOptions != null) {
				for (int index = 0; index < dbOptions.Length; index++) {
					DbOptions option = (DbOptions)dbOptions.GetValue(index);
					object optionValue = ConnectorConfiguration.optionBuilder.GetConfigAsObject(option);
					if (optionValue != null) {
						if ((optionValue is String) || (optionValue is Boolean) || (optionValue is Int32)) {
							rows.Add(FacebookMetadataAccess.CreateOptionRow(Enum.GetName(typeof(DbOptions), option), optionValue.ToString()));
						} else if (optionValue is String[]) {
							TextBuilder valueBuilder = new TextBuilder();
							String[] optionValues = (String[])optionValue;
							for (int j = 0; j < optionValues.Length; j++) {
								if (j != 0) {
									valueBuilder.Append(",");
								}
								valueBuilder.Append(optionValues[j]);
							}
							rows.Add(FacebookMetadataAccess.CreateOptionRow(Enum.GetName(typeof(DbOptions), option), valueBuilder.ToString()));
						}
					}
				}
			}
			return rows;
		}
		/// <summary>
		/// Walks the data access chain from the session onward and reports true if any link is an
		/// EnhancedSqlMarker. The walk goes on to the end of the chain and does not stop at the
		/// first match.
		/// </summary>
		private static bool SupportsEnhancedSql(ConnectionSession session) {
			bool result = false;
			IDataAccess dataAccess = session.GetNext();
			while (dataAccess != null) {
				if (dataAccess is EnhancedSqlMarker) {
					result = true;
				}
				// An exception while moving to the next link ends the walk. Whatever was found so
				// far is kept.
				try {
					dataAccess = dataAccess.GetNext();
				}
				catch (Exception) {
					dataAccess = null;
				}
			}
			return result;
		}
		/// <summary>
		/// An empty list is replaced by a default set. Otherwise each comma-separated piece is
		/// trimmed and upper-cased and the pieces are joined with commas and no spaces, so " left"
		/// and "substring " become "LEFT,SUBSTRING".
		/// </summary>
		private static string NormalizeStringFunctions(string functions) {
			if (Strings.IsNullOrEmpty(functions)) {
				return "ASCII,CHAR,CONCAT,LEFT,LTRIM,REPLACE,RIGHT,RTRIM,SOUNDEX,SPACE,SUBSTRING";
			}
			TextBuilder builder = new TextBuilder();
			string[] array = Strings.LD(functions, ',');
			foreach (string function in array) {
				string trimmed = function.Trim();
				if (builder.W() > 0) {
					builder.Append(",");
				}
				builder.Append(trimmed.ToUpper());
			}
			return builder.ToString();
		}
		/// <summary>
		/// Same normalisation as the string functions, with its own default list.
		/// </summary>
		private static string NormalizeNumericFunctions(string functions) {
			if (Strings.IsNullOrEmpty(functions)) {
				return "ABS,ACOS,ASIN,ATAN,CEILING,COS,COT,DEGREES,EXP,FLOOR,LOG,LOG10,PI,POWER,RADIANS,RAND,ROUND,SIGN,SIN,SQRT,TAN";
			}
			TextBuilder builder = new TextBuilder();
			string[] array = Strings.LD(functions, ',');
			foreach (string function in array) {
				string trimmed = function.Trim();
				if (builder.W() > 0) {
					builder.Append(",");
				}
				builder.Append(trimmed.ToUpper());
			}
			return builder.ToString();
		}
		/// <summary>
		/// Same normalisation, defaulting to four date and time functions.
		/// </summary>
		private static string NormalizeTimeDateFunctions(string functions) {
			if (Strings.IsNullOrEmpty(functions)) {
				return "CURRENT_DATE,CURRENT_TIMESTAMP,MONTH,YEAR";
			}
			TextBuilder builder = new TextBuilder();
			string[] array = Strings.LD(functions, ',');
			foreach (string function in array) {
				string trimmed = function.Trim();
				if (builder.W() > 0) {
					builder.Append(",");
				}
				builder.Append(trimmed.ToUpper());
			}
			return builder.ToString();
		}
		/// <summary>
		/// Asks the session whether a named feature is supported.
		/// </summary>
		private bool IsSupported(string feature) {
			return connection.se(feature);
		}
		private static ResultRow CreateSqlInfoRow(String name, String value) {
			var row = RowFactory.CreateRow();
			row.Set("NAME", name);
			row.Set("VALUE", value);

			return row;
		}
		private static ResultRow CreateOptionRow(string name, string value) {
			var row = RowFactory.CreateRow();
			row.Set("Name", name);
			row.Set("Value", value);

			return row;
		}
		private static string GetSqlCapabilities() {
			return ProviderSettings.GetFeatures();
		}
		/// <summary>
		/// An explicit type overrides the entry's own type. The entry's IsUpdateable extra info is
		/// passed to Strings.xj with true as the second argument for non-views and false for views,
		/// and the result is returned as "true" or "false".
		/// </summary>
		private static String GetIsUpdateable(TableInfo tableInfo, String tableType) {
			if (Strings.IsNullOrEmpty(tableType)) {
				tableType = tableInfo.GetTableType();
			}
			bool isView = Strings.EqualsIgnoreCase("VIEW", tableType);
			string text = Strings.xj(tableInfo.GetExtraInfo("IsUpdateable"), !isView) ? "true" : "false";
			return text;
		}
		private static String[] GetSupportedOperators() {
			return ProviderSettings.GetOperators();
		}
		/// <summary>
		/// ParseCustomColumns never returns null, so after the two Ensure calls both loops have
		/// lists to walk. Table specs are added first, which fixes the column order of
		/// sys_tablesviews.
		/// </summary>
		private static ItemList<CustomColumnSpec> MergeTableAndViewSpecs() {
			FacebookMetadataAccess.EnsureCustomTableSpecs();
			FacebookMetadataAccess.EnsureCustomViewSpecs();
			ItemList<CustomColumnSpec> merged = new ItemList<CustomColumnSpec>();
			foreach (var spec in FacebookMetadataAccess.customTableSpecs) {
				merged.Add(spec);
			}
			foreach (var spec in FacebookMetadataAccess.customViewSpecs) {
				merged.Add(spec);
			}
			return merged;
		}
		/// <summary>
		/// Each Ensure method parses its option only while its list is null. Because parsing
		/// returns an empty list when the option is unset, parsing happens at most once per list.
		/// </summary>
		private static void EnsureCustomCatalogSpecs() {
			if (FacebookMetadataAccess.customCatalogSpecs == null) {
				FacebookMetadataAccess.customCatalogSpecs = FacebookMetadataAccess.ParseCustomColumns(DbOptions.CustomizedSysCatalogs);
			}
		}
		private static void EnsureCustomTableSpecs() {
			if (FacebookMetadataAccess.customTableSpecs == null) {
				FacebookMetadataAccess.customTableSpecs = FacebookMetadataAccess.ParseCustomColumns(DbOptions.CustomizedSysTables);
			}
		}
		private static void EnsureCustomViewSpecs() {
			if (FacebookMetadataAccess.customViewSpecs == null) {
				FacebookMetadataAccess.customViewSpecs = FacebookMetadataAccess.ParseCustomColumns(DbOptions.CustomizedSysViews);
			}
		}
		private static void EnsureCustomTableColumnSpecs() {
			if (FacebookMetadataAccess.customTableColumnSpecs == null) {
				FacebookMetadataAccess.customTableColumnSpecs = FacebookMetadataAccess.ParseCustomColumns(DbOptions.CustomizedSysTableColumns);
			}
		}
		private static void EnsureCustomViewColumnSpecs() {
			if (FacebookMetadataAccess.customViewColumnSpecs == null) {
				FacebookMetadataAccess.customViewColumnSpecs = FacebookMetadataAccess.ParseCustomColumns(DbOptions.CustomizedSysViewColumns);
			}
		}
		/// <summary>
		/// Returns one string per right-hand side CriteriaResolver.RightSides finds for the column,
		/// in the order found, or null when there are none. Parameters are looked up by name in the
		/// collection.
		/// </summary>
		private String[] GetCriteriaValues(SqlQueryStatement statement, String columnName, QueryParameterCollection parameters) {
			var expressions = CriteriaResolver.RightSides(statement.GetCriteria(), columnName);
			if (expressions == null || expressions.Length == 0) {
				return null;
			}
			var values = new String[expressions.Length];
			for (int j = 0; j < expressions.Length; j++) {
				if (SqlHelper.IsParameter(expressions[j])) {
					var queryParameter = CriteriaResolver.FindParameter(parameters, ((SqlValueExpression)expressions[j]).GetParameterName());
					// A parameter named in the query but absent from the collection fails with
					// code 400, naming the parameter.
					if (queryParameter == null) {
						throw MetadataErrorFactory.Create(400, MessageFormatter.H("Parameter {0} was not found in the parameter collection.", new Object[]
						{
							((SqlValueExpression)expressions[j]).GetParameterName()
						}));
					}
					values[j] = queryParameter.GetValueAsString();
				} else {
					// Literal sides are evaluated, and the string form is stored.
					SqlValue evaluation = expressions[j].Evaluate();
					if (evaluation.GetValueType() == SqlValueType.NULL) {
						values[j] = null;
					}
					values[j] = evaluation.GetValueAsString((string)null);
				}
			}
			return values;
		}
		/// <summary>
		/// Plain, non-pattern lookup of the first value for a column.
		/// </summary>
		private String GetCriteriaValue(SqlQueryStatement statement, String columnName, QueryParameterCollection parameters) {
			return this.ResolveCriteriaValue(statement, columnName, parameters, false);
		}
		/// <summary>
		/// When StringHelper.C pairs the requested name with a select column's alias or name, the
		/// lookup uses that column's real name first and its alias second. For SELECT TableName AS
		/// tn ... WHERE tn = 'x', asking for TableName finds nothing under TableName and then tries
		/// tn.
		/// </summary>
		private String ResolveCriteriaValue(SqlQueryStatement statement, String columnName, QueryParameterCollection parameters, bool pattern) {
			String resolvedName = columnName;
			String alias = columnName;
			foreach (SqlColumn column in statement.GetColumns()) {
				if (StringHelper.C(columnName, column.GetAlias()) || StringHelper.C(columnName, column.GetColumnName())) {
					resolvedName = column.GetColumnName();
					alias = column.GetAlias();
					break;
				}
			}
			// The alias is tried only when the first lookup found nothing and the alias differs
			// from the resolved name.
			var text = this.EvaluateCriteriaValue(statement, resolvedName, parameters, pattern);
			if (text == null && !StringHelper.C(resolvedName, alias)) {
				return this.EvaluateCriteriaValue(statement, alias, parameters, pattern);
			}
			return text;
		}
		/// <summary>
		/// Returns the first right-hand side for the column as a string. It is null when there is
		/// none or the literal is NULL. A parameter is read from the collection, and a missing
		/// parameter fails with code 400.
		/// </summary>
		private String EvaluateCriteriaValue(SqlQueryStatement statement, String columnName, QueryParameterCollection parameters, bool pattern) {
			var sqlExpression = CriteriaResolver.FirstRightSide(statement.GetCriteria(), columnName, pattern);
            if(sqlExpression == null)
            {
				return null;
            }
			else if(SqlHelper.IsParameter(sqlExpression))
            {
				var queryParameter = CriteriaResolver.FindParameter(parameters, ((SqlValueExpression)sqlExpression).GetParameterName());
				if (queryParameter == null)
				{
					throw MetadataErrorFactory.Create(400, MessageFormatter.H("Parameter {0} was not found in the parameter collection.", new Object[]
					{
						((SqlValueExpression)sqlExpression).GetParameterName()
					}));
				}
				return queryParameter.GetValueAsString();
			}
			else
            {
				var evaluation = sqlExpression.Evaluate();
				if (evaluation.GetValueType() == SqlValueType.NULL)
				{
					return null;
				}
				return evaluation.GetValueAsString(null);
			}
		}
		/// <summary>
		/// Pairs an output column name with the extra-info key whose value fills that column on
		/// each listed catalog, table, view or column.
		/// </summary>
		private sealed class CustomColumnSpec {
			public String ColumnName;
			public String ExtraInfoKey;
			public CustomColumnSpec(String columnName, String extraInfoKey) {
				this.ColumnName = columnName;
				this.ExtraInfoKey = extraInfoKey;
			}
			/// <summary>
			/// Compares the two column names ignoring case, so "Region" and "REGION" count as the
			/// same.
			/// </summary>
			public bool HasSameColumnName(FacebookMetadataAccess.CustomColumnSpec other) {
				if (Strings.EqualsIgnoreCase(this.ColumnName, other.ColumnName)) {
					return true;
				}
				return false;
			}
		}
	}
}
