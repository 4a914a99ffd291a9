/*
 * Serves cached database metadata. Catalogs, schemas, tables, views and procedures live in a
 * CatalogRegistry tree, while columns, indexes and procedure parameters live in flat dictionaries
 * keyed by BuildKey. Add methods resolve each item's catalog and schema against the request and
 * the configured defaults before storing. Get methods apply defaults as well and return null when
 * the cache cannot answer. ApplyState pushes cache states down the tree, ClearCaches discards
 * everything once the registry has aged past the interval, and GetLock hands out one lock object
 * per catalog, schema or table scope.
 */
namespace ODataProvider
{
	using System;

	using EvdeFen.Sql;

	internal sealed class SchemaCache
	{
		/// <summary>
		/// Used whenever a request or an item leaves the catalog out.
		/// </summary>
		private string defaultCatalog;
		/// <summary>
		/// Used whenever a request or an item leaves the schema out.
		/// </summary>
		private string defaultSchema;
		/// <summary>
		/// Age in seconds after which ClearCaches drops the cached data.
		/// </summary>
		private int cacheIntervalSecs;
		/// <summary>
		/// One lock object per BuildKey path, created by GetLock and kept across ClearCaches.
		/// </summary>
		private StringDictionary<string, object> locks = new StringDictionary<string, object>();

		/// <summary>
		/// Flat per-table stores keyed by BuildKey. They carry no cache state, so any key present
		/// is returned as found.
		/// </summary>
		private StringDictionary<string, CacheEntry> indexCache = new StringDictionary<string, CacheEntry>();
		private StringDictionary<string, CacheEntry> columnCache = new StringDictionary<string, CacheEntry>();
		private StringDictionary<string, CacheEntry> parameterCache = new StringDictionary<string, CacheEntry>();

		/// <summary>
		/// Replaced by ClearCaches, which also changes the object that GetSyncRoot returns.
		/// </summary>
		private CatalogRegistry registry;
		private int batchCount;

		public SchemaCache(string catalogName, string schemaName, int cacheIntervalSecs)
		{
			this.defaultSchema = schemaName;
			this.defaultCatalog = catalogName;
			registry = new CatalogRegistry();
			this.cacheIntervalSecs = cacheIntervalSecs;
			batchCount = 1;
		}

		/// <summary>
		/// Null and "" map to the same key, and "Sales" and "SALES" both map to "SALES", so every
		/// lookup in the tree ignores case.
		/// </summary>
		public static string NormalizeKey(string table)
		{
			string retVal = (table == null) ? "" : table.ToUpper();
			return retVal;
		}

		/// <summary>
		/// Each non-empty part is passed to the builder followed by a "\0" separator, and empty
		/// parts leave only the separator; the text is then upper-cased. The separators keep ("AB",
		/// "C") apart from ("A", "BC"), and GetColumns relies on this layout to form prefixes.
		/// </summary>
		public static string BuildKey(string catalog, string schema, string table)
		{
			CamlStringBuilder canonicalTableName = new CamlStringBuilder();
			if (!StringHelper.IsNullOrEmpty(catalog))
			{
				canonicalTableName.vQ(catalog);
			}
			canonicalTableName.vQ("\0");
			if (!StringHelper.IsNullOrEmpty(schema))
			{
				canonicalTableName.vQ(schema);
			}
			canonicalTableName.vQ("\0");
			if (!StringHelper.IsNullOrEmpty(table))
			{
				canonicalTableName.vQ(table);
			}
			canonicalTableName.vQ("\0");
			string retVal = canonicalTableName.ToString().ToUpper();
			return retVal;
		}

		public void AddCatalogs(CatalogInfo[] catalogs)
		{
			registry.StoreCatalogs(catalogs);
		}

		/// <summary>
		/// Passes a null catalog, so the result is null unless the registry State is lock_Renamed.
		/// </summary>
		public CatalogInfo[] GetCatalogs()
		{
			ValueList<object> catalogs = registry.QueryChildren(CacheEnums.ObjectKind.catalogs, null, null, null);
			if (catalogs != null)
			{
				CatalogInfo[] retVal = new CatalogInfo[catalogs.G()];
				for (int i = 0; i < retVal.Length; i++)
				{
					retVal[i] = (CatalogInfo)catalogs.Cy(i);
				}
				return retVal;
			}
			return null;
		}

		/// <summary>
		/// Each schema is filed under its own catalog name if that is set, else under the catalog
		/// argument, else under the default catalog.
		/// </summary>
		public void AddSchemas(string catalog, SchemaInfo[] schemas)
		{
			for (int i = 0; i < schemas.Length; i++)
			{
				SchemaInfo schema = schemas[i];

				string catalogKey = ResolveCatalog(catalog, schema.GetCatalogName());

				string schemaKey = schema.GetSchemaName();

				// The schemas kind takes the schema name as the item name and has no parent
				// schema.
				registry.StoreChild(CacheEnums.ObjectKind.schemas, catalogKey, null, schemaKey, schema);
			}
		}

		public SchemaInfo[] GetSchemas(string catalog)
		{
			ValueList<object> schemas = registry.QueryChildren(CacheEnums.ObjectKind.schemas, catalog, null, null);
			if (schemas != null)
			{
				SchemaInfo[] retVal = new SchemaInfo[schemas.G()];
				for (int i = 0; i < retVal.Length; i++)
				{
					retVal[i] = (SchemaInfo)schemas.Cy(i);
				}
				return retVal;
			}
			return null;
		}

		/// <summary>
		/// Each table is filed under its own catalog and schema when set, otherwise under the
		/// arguments, then the defaults.
		/// </summary>
		public void AddTables(string catalog, string schema, TableInfo[] tables)
		{
			for (int i = 0; i < tables.Length; i++)
			{
				TableInfo table = tables[i];

				string catalogKey = ResolveCatalog(catalog, table.GetCatalogName());

				string schemaKey = ResolveSchema(schema, table.GetSchemaName());

				registry.StoreChild(CacheEnums.ObjectKind.tables, catalogKey, schemaKey, table.GetTableName(), table);
			}
		}

		/// <summary>
		/// Without the SupportsMultipleCatalogs option, the catalog argument is replaced by the
		/// default catalog; SupportsMultipleSchemas does the same for the schema. A null tableName
		/// lists every table in scope.
		/// </summary>
		public TableInfo[] GetTables(string catalog, string schema, string tableName)
		{
			if (!ConfigAccess.v.GetConfigAsBoolean(DbOptions.SupportsMultipleCatalogs, false))
			{
				catalog = this.defaultCatalog;
			}


			if (!ConfigAccess.v.GetConfigAsBoolean(DbOptions.SupportsMultipleSchemas, false))
			{
				schema = this.defaultSchema;
			}

			// Null means the cache cannot answer; it is not the same as an empty result.
			ValueList<object> tables = registry.QueryChildren(CacheEnums.ObjectKind.tables, catalog, schema, tableName);
			if (tables != null)
			{
				TableInfo[] retVal = new TableInfo[tables.G()];
				for (int i = 0; i < retVal.Length; i++)
				{
					retVal[i] = (TableInfo)tables.Cy(i);
				}
				return retVal;
			}
			return null;
		}

		public void AddViews(string catalog, string schema, TableInfo[] views)
		{
			for (int i = 0; i < views.Length; i++)
			{
				TableInfo view = views[i];

				string catalogKey = ResolveCatalog(catalog, view.GetCatalogName());

				string schemaKey = ResolveSchema(schema, view.GetSchemaName());

				registry.StoreChild(CacheEnums.ObjectKind.views, catalogKey, schemaKey, view.GetTableName(), view);
			}
		}

		/// <summary>
		/// Applies the same option-driven defaulting as GetTables, here for views.
		/// </summary>
		public TableInfo[] GetViews(string catalog, string schema, string tableName)
		{
			if (!ConfigAccess.v.GetConfigAsBoolean(DbOptions.SupportsMultipleCatalogs, false))
			{
				catalog = this.defaultCatalog;
			}

			if (!ConfigAccess.v.GetConfigAsBoolean(DbOptions.SupportsMultipleSchemas, false))
			{
				schema = this.defaultSchema;
			}

			ValueList<object> views = registry.QueryChildren(CacheEnums.ObjectKind.views, catalog, schema, tableName);
			if (views != null)
			{
				TableInfo[] retVal = new TableInfo[views.G()];
				for (int i = 0; i < retVal.Length; i++)
				{
					retVal[i] = (TableInfo)views.Cy(i);
				}
				return retVal;
			}
			return null;
		}

		public void AddProcedures(string catalog, string schema, SpInfo[] sps)
		{
			for (int i = 0; i < sps.Length; i++)
			{
				SpInfo sp = sps[i];

				string catalogKey = ResolveCatalog(catalog, sp.GetCatalogName());

				string schemaKey = ResolveSchema(schema, sp.GetSchemaName());

				registry.StoreChild(CacheEnums.ObjectKind.sps, catalogKey, schemaKey, sp.GetProcedureName(), sp);
			}
		}

		/// <summary>
		/// Applies the same option-driven defaulting as GetTables, here for stored procedures.
		/// </summary>
		public SpInfo[] GetProcedures(string catalog, string schema, string spName)
		{
			if (!ConfigAccess.v.GetConfigAsBoolean(DbOptions.SupportsMultipleCatalogs, false))
			{
				catalog = this.defaultCatalog;
			}

			if (!ConfigAccess.v.GetConfigAsBoolean(DbOptions.SupportsMultipleSchemas, false))
			{
				schema = this.defaultSchema;
			}

			ValueList<object> sps = registry.QueryChildren(CacheEnums.ObjectKind.sps, catalog, schema, spName);
			if (sps != null)
			{
				SpInfo[] retVal = new SpInfo[sps.G()];
				for (int i = 0; i < retVal.Length; i++)
				{
					retVal[i] = (SpInfo)sps.Cy(i);
				}
				return retVal;
			}
			return null;
		}

		/// <summary>
		/// Unlike GetTables, only a null catalog or schema is defaulted, whatever the options say.
		/// </summary>
		public ColumnInfo[] GetColumns(string catalog, string schema, string tableName)
		{
			if (catalog == null)
			{
				catalog = this.defaultCatalog;
			}
			if (schema == null)
			{
				schema = this.defaultSchema;
			}

			string key = BuildKey(catalog, schema, tableName);

			// Exact match, just return it
			if (tableName != null)
			{
				// With a table name, only the exact key is looked up: null means not cached, and a
				// key stored by AddColumns with no columns is still found.
				ColumnInfo[] retVal = null;
				if (columnCache.ContainsKey(key))
				{
					CacheEntry entry = columnCache.e(key);
					retVal = (ColumnInfo[])entry.r;
				}
				return retVal;
			}

			// No table name: collect the columns of every cached table whose key starts with the given catalog/schema
			string prefix;
			// After the defaulting above, catalog or schema can be null here only when the
			// matching default is null.
			if (catalog == null)
			{
				prefix = BuildKey(catalog, null, null);
				prefix = TextHelper.Substring(prefix, 0, prefix.Length - 3);
			}
			else if (schema == null)
			{
				prefix = BuildKey(catalog, null, null);
				prefix = TextHelper.Substring(prefix, 0, prefix.Length - 2);
			}
			else
			{
				// For catalog "DB" and schema "DBO", BuildKey gives "DB\0DBO\0\0". Dropping one
				// character leaves "DB\0DBO\0", which every table key of that schema starts with.
				prefix = BuildKey(catalog, schema, null);
				prefix = TextHelper.Substring(prefix, 0, prefix.Length - 1);
			}

			ValueList<ColumnInfo> retValList = null;
			KeyEnumerator itor = columnCache.b();
			// Walks every cached column key, so the cost grows with the whole column cache, and
			// matches from several tables are concatenated.
			while (itor.Dn())
			{
				string itemKey = (string)itor.DS();
				if (StringHelper.StartsWith(itemKey, prefix, false))
				{
					if (retValList == null)
						retValList = new ValueList<ColumnInfo>();
					ColumnInfo[] columns = (ColumnInfo[])columnCache.e(itemKey).r;
					for (int i = 0; i < columns.Length; i++)
					{
						ColumnInfo column = columns[i];
						retValList.Add(column);
					}
				}
			}
			// Null when no key matched, so an empty scope reads as a miss.
			return retValList == null ? null : retValList.O();
		}

		/// <summary>
		/// Exact-key lookup only: a null catalog or schema falls back to the default, and null
		/// means not cached.
		/// </summary>
		public SpParameterInfo[] GetProcedureParameters(string catalog, string schema, string spName)
		{
			if (catalog == null)
			{
				catalog = this.defaultCatalog;
			}

			if (schema == null)
			{
				schema = this.defaultSchema;
			}

			string key = BuildKey(catalog, schema, spName);
			SpParameterInfo[] retVal = null;
			if (parameterCache.ContainsKey(key))
			{
				CacheEntry di = (CacheEntry)parameterCache.e(key);
				retVal = (SpParameterInfo[])di.r;
			}
			return retVal;
		}

		/// <summary>
		/// Exact-key lookup only, with the same defaults as GetProcedureParameters.
		/// </summary>
		public IndexInfo[] GetIndexes(string catalog, string schema, string tableName)
		{
			if (catalog == null)
			{
				catalog = this.defaultCatalog;
			}

			if (schema == null)
			{
				schema = this.defaultSchema;
			}

			String key = BuildKey(catalog, schema, tableName);
			IndexInfo[] retVal = null;
			if (indexCache.ContainsKey(key))
			{
				CacheEntry entry = (CacheEntry)indexCache.e(key);
				retVal = (IndexInfo[])entry.r;
			}
			return retVal;
		}

		/// <summary>
		/// An empty or null list is still stored, as an empty array under the key built from the
		/// arguments and defaults, so a later GetIndexes finds the key. Otherwise the whole array
		/// goes under the first index's catalog and schema.
		/// </summary>
		public void AddIndexes(string catalog, string schema, string tableName, IndexInfo[] indexes)
		{
			String key;
			if ((indexes == null) || (indexes.Length == 0))
			{
				key = BuildKey(ResolveCatalog(catalog, null), ResolveSchema(schema, null), tableName);
				StoreIndexes(key, new IndexInfo[0]);
			}
			else
			{
				key = BuildKey(ResolveCatalog(catalog, indexes[0].GetCatalogName()), ResolveSchema(schema, indexes[0].GetSchemaName()), tableName);
				StoreIndexes(key, indexes);
			}
		}

		/// <summary>
		/// Empty or null input is stored as an empty array, just as in AddIndexes.
		/// </summary>
		public void AddColumns(string catalog, string schema, string tableName, ColumnInfo[] columns)
		{
			String key;
			if ((columns == null) || (columns.Length == 0))
			{
				key = BuildKey(ResolveCatalog(catalog, null), ResolveSchema(schema, null), tableName);
				StoreColumns(key, new ColumnInfo[0]);
			}
			else
			{
				// The columns may belong to several tables: group them per table key
				if ((tableName == null)
					|| ((catalog == null) && (ConfigAccess.v.GetConfigAsBoolean(DbOptions.SupportsMultipleCatalogs, false)))
					|| ((schema == null) && (ConfigAccess.v.GetConfigAsBoolean(DbOptions.SupportsMultipleSchemas, false))))
				{
					// Grouping happens when no table name was given, or when a null catalog or
					// schema may span several because the options allow many. Each column is filed
					// under its own resolved catalog, schema and table name, so columns of T1 and
					// T2 passed with a null tableName end up under two keys.
					StringDictionary<string, ValueList<ColumnInfo>> tableNameToColumnMap = new StringDictionary<string, ValueList<ColumnInfo>>();
					for (int i = 0; (columns != null) && (i < columns.Length); i++)
					{
						ColumnInfo column = columns[i];
						String catalogKey = ResolveCatalog(catalog, column.GetCatalogName());
						String schemaKey = ResolveSchema(schema, column.GetSchemaName());
						String tableNameKey = column.GetTableName();

						String fullKey = BuildKey(catalogKey, schemaKey, tableNameKey);
						ValueList<ColumnInfo> columnList;
						if (tableNameToColumnMap.ContainsKey(fullKey))
						{
							columnList = tableNameToColumnMap.e(fullKey);
						}
						else
						{
							columnList = new ValueList<ColumnInfo>();
							tableNameToColumnMap.O(fullKey, columnList);
						}
						columnList.Add(column);
					}
					KeyEnumerator enummie = tableNameToColumnMap.b();
					while (enummie.Dn())
					{
						String curKey = (string)enummie.DS();
						ValueList<ColumnInfo> columnList = tableNameToColumnMap.e(curKey);
						// Tables with no column in this call are left untouched.
						StoreColumns(curKey, columnList.O());
					}
				}
				// Normal case, all in one call!
				else
				{
					// Single table: the key uses the given table name with the first column's
					// catalog and schema.
					key = BuildKey(ResolveCatalog(catalog, columns[0].GetCatalogName()), ResolveSchema(schema, columns[0].GetSchemaName()), tableName);
					StoreColumns(key, columns);
				}
			}
		}

		/// <summary>
		/// Empty or null parameters are stored as an empty array; otherwise the key takes the first
		/// parameter's catalog and schema.
		/// </summary>
		public void AddProcedureParameters(string catalog, string schema, string spName, SpParameterInfo[] parameters)
		{
			String key;
			if ((parameters == null) || (parameters.Length == 0))
			{
				key = BuildKey(ResolveCatalog(catalog, null), ResolveSchema(schema, null), spName);
				StoreParameters(key, new SpParameterInfo[0]);
			}
			else
			{
				key = BuildKey(ResolveCatalog(catalog, parameters[0].GetCatalogName()), ResolveSchema(schema, parameters[0].GetSchemaName()), spName);
				StoreParameters(key, parameters);
			}
		}

		/// <summary>
		/// Kinds other than the five listed are ignored.
		/// </summary>
		public void ApplyState(CacheEnums.ObjectKind type, string catalog, string schema, CacheEnums.CacheState status)
		{
			if (type == CacheEnums.ObjectKind.catalogs)
			{
				SetCatalogsState(status);
			}
			else if (type == CacheEnums.ObjectKind.schemas)
			{
				SetSchemasState(catalog, status);
			}
			else if (type == CacheEnums.ObjectKind.views)
			{
				SetViewsState(catalog, schema, status);
			}
			else if (type == CacheEnums.ObjectKind.tables)
			{
				SetTablesState(catalog, schema, status);
			}
			else if (type == CacheEnums.ObjectKind.sps)
			{
				SetProceduresState(catalog, schema, status);
			}
		}

		/// <summary>
		/// Does nothing until the registry is older than cacheIntervalSecs. Then the registry and
		/// the three flat stores are all replaced, while the lock objects in locks survive.
		/// </summary>
		public void ClearCaches()
		{
			object obj = GetSyncRoot(CacheEnums.ObjectKind.catalogs, null, null, null);
			lock (obj)
			{
				if (registry.IsExpired(cacheIntervalSecs))
				{
					this.registry = new CatalogRegistry();
					indexCache = new StringDictionary<string, CacheEntry>();
					columnCache = new StringDictionary<string, CacheEntry>();
					parameterCache = new StringDictionary<string, CacheEntry>();
				}
			}
		}

		/// <summary>
		/// The first ContainsKey check skips locking when the key exists. The second check, inside
		/// lock (locks), makes sure that callers racing past the first check create only one object
		/// per key. For example, GetLock(tables, null, null, "T") uses the key of (defaultCatalog,
		/// defaultSchema, null).
		/// </summary>
		public object GetLock(CacheEnums.ObjectKind type, string catalog, string schema, string tableName)
		{
			string[] fqd = GetLockPath(type, catalog, schema, tableName);
			string key = BuildKey(fqd[0], fqd[1], fqd[2]);
			if (!locks.ContainsKey(key))
			{
				lock (locks)
				{
					if (!locks.ContainsKey(key))
					{
						locks.O(key, new object());
					}
				}
			}
			object retVal = locks.e(key);
			return retVal;
		}

		/// <summary>
		/// Ignores its arguments and returns whatever registry object is current at the call.
		/// </summary>
		public object GetSyncRoot(CacheEnums.ObjectKind type, string catalog, string schema, string tableName)
		{
			object retVal = this.registry;
			return retVal;
		}

		public void BeginBatch()
		{
			this.batchCount += 1;
		}

		public void EndBatch()
		{
			this.batchCount -= 1;
		}

		private void StoreColumns(string key, ColumnInfo[] columninfos)
		{
			CacheEntry ci = new CacheEntry();
			ci.r = columninfos;
			ci.w = ArrayHelper.CurrentTimeMillis();
			columnCache.O(key, ci);
		}

		private void StoreIndexes(string key, IndexInfo[] indexinfos)
		{
			CacheEntry ci = new CacheEntry();
			ci.r = indexinfos;
			ci.w = ArrayHelper.CurrentTimeMillis();
			indexCache.O(key, ci);
		}

		private void StoreParameters(string key, SpParameterInfo[] spparameterinfos)
		{
			CacheEntry ci = new CacheEntry();
			ci.r = spparameterinfos;
			ci.w = ArrayHelper.CurrentTimeMillis();
			parameterCache.O(key, ci);
		}

		/// <summary>
		/// A registry already in lock_Renamed keeps that state; any other state is overwritten.
		/// </summary>
		private void SetCatalogsState(CacheEnums.CacheState status)
		{
			if (this.registry.State != CacheEnums.CacheState.lock_Renamed)
			{
				this.registry.State = status;
			}
		}

		/// <summary>
		/// Sets the catalog entries' State, which QueryItems reads for schema listings. A null
		/// catalog covers every cached catalog, an unknown name is ignored, and entries in
		/// lock_Renamed keep that state.
		/// </summary>
		private void SetSchemasState(string catalog, CacheEnums.CacheState status)
		{
			if (catalog == null)
			{
				ValueList<CatalogEntry> catalogs = this.registry.GetAllCatalogs();
				for (int i = 0; i < catalogs.G(); i++)
				{
					CatalogEntry catalogN = catalogs.Cy(i);
					if (catalogN.State != CacheEnums.CacheState.lock_Renamed)
					{
						catalogN.State = status;
					}
				}

			}
			else
			{
				CatalogEntry catalogN = this.registry.FindCatalog(catalog);
				if ((catalogN != null) && (catalogN.State != CacheEnums.CacheState.lock_Renamed))
				{
					catalogN.State = status;
				}
			}
		}

		/// <summary>
		/// A null catalog reaches every cached catalog. The schema argument is passed through,
		/// where null means every schema of that catalog.
		/// </summary>
		private void SetTablesState(string catalog, string schema, CacheEnums.CacheState status)
		{
			if (catalog == null)
			{
				ValueList<CatalogEntry> catalogs = this.registry.GetAllCatalogs();
				for (int i = 0; i < catalogs.G(); i++)
				{
					CatalogEntry catalogN = catalogs.Cy(i);
					catalogN.SetTableState(schema, status);
				}
			}
			else
			{
				CatalogEntry catalogN = this.registry.FindCatalog(catalog);
				if (catalogN != null)
				{
					catalogN.SetTableState(schema, status);
				}
			}
		}

		/// <summary>
		/// Same reach as SetTablesState, applied to view state.
		/// </summary>
		private void SetViewsState(string catalog, string schema, CacheEnums.CacheState status)
		{
			if (catalog == null)
			{
				ValueList<CatalogEntry> catalogs = this.registry.GetAllCatalogs();
				for (int i = 0; i < catalogs.G(); i++)
				{
					CatalogEntry catalogN = catalogs.Cy(i);
					catalogN.SetViewState(schema, status);
				}
			}
			else
			{
				CatalogEntry catalogN = this.registry.FindCatalog(catalog);
				if (catalogN != null)
				{
					catalogN.SetViewState(schema, status);
				}
			}
		}

		/// <summary>
		/// Same reach as SetTablesState, applied to procedure state.
		/// </summary>
		private void SetProceduresState(string catalog, string schema, CacheEnums.CacheState status)
		{
			if (catalog == null)
			{
				ValueList<CatalogEntry> catalogs = this.registry.GetAllCatalogs();
				for (int i = 0; i < catalogs.G(); i++)
				{
					CatalogEntry catalogN = catalogs.Cy(i);
					catalogN.SetProcedureState(schema, status);
				}
			}
			else
			{
				CatalogEntry catalogN = this.registry.FindCatalog(catalog);
				if (catalogN != null)
				{
					catalogN.SetProcedureState(schema, status);
				}
			}
		}

		/// <summary> Returns the item's own catalog, else the requested one,
		/// else the default catalog.
		/// </summary>
		private string ResolveCatalog(string catalogIn, string catalog)
		{
			string retVal = catalog;
			// ResolveCatalog("DB", "") gives "DB", and ResolveCatalog(null, "") falls through to
			// defaultCatalog.
			if (StringHelper.IsNullOrEmpty(catalog))
			{
				retVal = catalogIn;
			}
			if (StringHelper.IsNullOrEmpty(retVal))
			{
				retVal = this.defaultCatalog;
			}
			return retVal;
		}

		/// <summary> Returns the item's own schema, else the requested one,
		/// else the default schema.
		/// </summary>
		private string ResolveSchema(string schemaIn, string schema)
		{
			string retVal = schema;
			// ResolveSchema("DBO", null) gives "DBO", while a non-empty item schema always wins
			// over the argument.
			if (StringHelper.IsNullOrEmpty(schema))
			{
				retVal = schemaIn;
			}
			if (StringHelper.IsNullOrEmpty(retVal))
			{
				retVal = this.defaultSchema;
			}
			return retVal;
		}

		/// <summary>
		/// Sets lock scope: one lock for the catalog list, one per catalog for schemas, one per
		/// catalog and schema for tables, views and procedures, and one per table for any other
		/// kind. Null parts are filled from the defaults except where the scope drops them.
		/// </summary>
		private string[] GetLockPath(CacheEnums.ObjectKind type, string catalog, string schema, string tableName)
		{
			switch (type)
			{
				case CacheEnums.ObjectKind.catalogs:
					catalog = null;
					schema = null;
					tableName = null;
					break;
				case CacheEnums.ObjectKind.schemas:
					catalog = catalog != null ? catalog : this.defaultCatalog;
					schema = null;
					tableName = null;
					break;
				case CacheEnums.ObjectKind.tables:
				case CacheEnums.ObjectKind.views:
				case CacheEnums.ObjectKind.sps:
					catalog = catalog != null ? catalog : this.defaultCatalog;
					schema = schema != null ? schema : this.defaultSchema;
					tableName = null;
					break;
				default:
					catalog = catalog != null ? catalog : this.defaultCatalog;
					schema = schema != null ? schema : this.defaultSchema;
					break;
			}
			string[] retVal = new string[] {catalog, schema, tableName};
			return retVal;
		}
	}
}
