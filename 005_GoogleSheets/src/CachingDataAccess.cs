/*
 * Sits in a chain of IDataAccess layers and answers metadata requests (catalogs, schemas, tables,
 * views, procedures, columns, indexes and procedure parameters) from a cache shared by every
 * instance in the process. It calls the next layer only when caching for that kind is off or the
 * cache has no answer yet. Each instance builds a key from its connection's properties and finds
 * or creates one MetadataCacheEntry for that key in a static map, so connections with equal keys
 * share one entry. A cached request reads the entry, takes a per-query lock, reads again, calls
 * next, and then writes the result and its completeness marks under a second lock. Query
 * execution, connection and transaction calls go straight to the next layer.
 */
using EvdeFen;
using EvdeFen.Sql;
using System;
using System.Collections.Generic;
using System.Linq;

namespace GoogleSheets
{
    // Metadata caching.
    internal partial class CachingDataAccess : ITypedTableSource, IDataAccess
    {
        /// <summary>
        /// Reads the per-kind switches, the duration and the key from the connection before
        /// touching the shared map, because the key decides which entry this instance uses. An
        /// entry already present for the key has g called on it under the lock. No entry is created
        /// here; GetOrCreateEntry does that on the first cached metadata call.
        /// </summary>
        public CachingDataAccess(IDataConnection dataConnection, IDataAccess next)
        {
            this.next = next;
            // A plain cast, so a connection object of any other type throws InvalidCastException
            // here.
            this.connection = (ConnectionHandle)dataConnection;

            metadataSchema = LoadCacheFlags(connection);

            // 3600 is the fallback when the "schemacacheduration" property is empty or not a
            // number.
            cacheDuration = getCacheDuration(3600);
            // cacheKey is still null at this point, so getCacheSchemaKey builds the key from the
            // connection properties and stores it in the field. Later calls reuse the stored key.
            cacheKey = getCacheSchemaKey();

            // The shared map is static, so every access that can change it locks on one static
            // lock object.
            lock (metadataSchemaCacheLock)
            {
                // Only an entry that already exists is touched. With no entry for this key nothing
                // happens until a metadata call creates one.
                if (metadataSchemaCache.ContainsKey(cacheKey))
                {
                    MetadataCacheEntry lSchemaCacheMetadata = metadataSchemaCache.m(cacheKey);
                    lSchemaCacheMetadata.g();
                }
            }
        }

        /// <summary>
        /// Replaces the shared map with an empty one, so every connection starts a new entry on its
        /// next metadata call. The swap is made under the same lock object that guards the map.
        /// </summary>
        public static void ResetSharedEntries()
        {
            lock (metadataSchemaCacheLock)
            {
                metadataSchemaCache = new KeyIndexMap<string, MetadataCacheEntry>();
            }
        }

        /// <summary>
        /// Returns the shared entry for this connection's key and creates it on first use. The
        /// first lookup runs without the lock so the hit path stays cheap, and a null from m counts
        /// as absent. On a miss the lock is taken and the map checked again, so two threads that
        /// miss at the same moment get the same entry instead of each storing its own.
        /// </summary>
        internal MetadataCacheEntry GetOrCreateEntry()
        {
            string queryCacheSchemaKey = getCacheSchemaKey();
            MetadataCacheEntry metadata = metadataSchemaCache.m(queryCacheSchemaKey);
            if (metadata != null)
            {
                return metadata;
            }

            lock (metadataSchemaCacheLock)
            {
                if (metadataSchemaCache.ContainsKey(queryCacheSchemaKey))
                {
                    return metadataSchemaCache.m(queryCacheSchemaKey);
                }
                else
                {
                    // The entry takes this connection's current catalog and schema names and the
                    // configured duration. Later connections with the same key reuse the entry
                    // without passing their own names.
                    MetadataCacheEntry newMetadata = new MetadataCacheEntry(connection.GetCatalogName(), connection.GetSchemaName(), cacheDuration);
                    metadataSchemaCache.R(queryCacheSchemaKey, newMetadata);
                    return newMetadata;
                }
            }
        }

        /// <summary>
        /// Decides whether one kind of metadata is cached for this connection. For
        /// catalogs/schemas, tables/views and indexes there are three steps: a non-empty singular
        /// property such as "cachemetadatatable" wins, then the plural one such as
        /// "cachemetadatatables", then the DbOptions value read with fallback true. Any kind not
        /// listed returns false.
        /// </summary>
        private static bool caching(MetadataKind cacheType, ConnectionHandle dataConnection)
        {

            switch (cacheType)
            {
                case MetadataKind.Catalogs:
                case MetadataKind.Schemas:

                    string connectionPropertySingular = dataConnection.GetConnectionProperty("cachemetadataschema");
                    string connectionPropertyPlural = dataConnection.GetConnectionProperty("cachemetadataschemas");
                    bool schemaDefaultMetadataCaching = dataConnection.xf(DbOptions.CacheMetadataSchemas, true);

                    // Convert.ToBoolean accepts only true or false, in any letter case. If
                    // cachemetadataschema is "yes", the FormatException is caught and the default
                    // is returned, without trying the plural property even when that holds
                    // "false". If the singular is "false" and the plural "true", the result is
                    // false.
                    try
                    {
                        if (!string.IsNullOrEmpty(connectionPropertySingular))
                        {
                            return Convert.ToBoolean(connectionPropertySingular);
                        }
                        else if (!string.IsNullOrEmpty(connectionPropertyPlural))
                        {
                            return Convert.ToBoolean(connectionPropertyPlural);
                        }

                        return schemaDefaultMetadataCaching;
                    }
                    catch (Exception)
                    {
                        return schemaDefaultMetadataCaching;
                    }

                // Tables and views share one setting, the same way catalogs and schemas share one
                // above.
                case MetadataKind.Tables:
                case MetadataKind.Views:
                    string connectionPropertySingularTable = dataConnection.GetConnectionProperty("cachemetadatatable");
                    string connectionPropertyPluralTable = dataConnection.GetConnectionProperty("cachemetadatatables");
                    bool tableDefaultMetadataCaching = dataConnection.xf(DbOptions.CacheMetadataTables, true);

                    try
                    {

                        if (!string.IsNullOrEmpty(connectionPropertySingularTable))
                        {
                            return Convert.ToBoolean(connectionPropertySingularTable);
                        }
                        else if (!string.IsNullOrEmpty(connectionPropertyPluralTable))
                        {
                            return Convert.ToBoolean(connectionPropertyPluralTable);
                        }

                        return tableDefaultMetadataCaching;
                    }
                    catch (Exception)
                    {
                        return tableDefaultMetadataCaching;
                    }

                // Columns, procedures and procedure parameters each read one property name through
                // xx, with the DbOptions value (fallback true) as its second argument.
                case MetadataKind.Columns:
                    return dataConnection.xx("cachemetadatatablecolumns", dataConnection.xf(DbOptions.CacheMetadataTableColumns, true));

                case MetadataKind.Procedures:
                    return dataConnection.xx("cachemetadataprocedures", dataConnection.xf(DbOptions.CacheMetadataProcedures, true));

                case MetadataKind.ProcedureParameters:
                    return dataConnection.xx("cachemetadataprocedureparameters", dataConnection.xf(DbOptions.CacheMetadataProcedureParameters, true));

                // Same three-step order as for schemas and tables: singular property, then plural,
                // then the DbOptions default.
                case MetadataKind.Indexes:
                    string connectionPropertySingularIndex = dataConnection.GetConnectionProperty("cachemetadataindex");
                    string connectionPropertyPluralIndex = dataConnection.GetConnectionProperty("cachemetadataindexes");
                    bool indexDefaultMetadataCaching = dataConnection.xf(DbOptions.CacheMetadataIndex, true);

                    try
                    {
                        if (!string.IsNullOrEmpty(connectionPropertySingularIndex))
                        {
                            return Convert.ToBoolean(connectionPropertySingularIndex);
                        }
                        else if (!string.IsNullOrEmpty(connectionPropertyPluralIndex))
                        {
                            return Convert.ToBoolean(connectionPropertyPluralIndex);
                        }

                        return indexDefaultMetadataCaching;
                    }
                    catch (Exception)
                    {
                        return indexDefaultMetadataCaching;
                    }

                // LoadCacheFlags never passes Catalogs or Views; it copies the Schemas and Tables
                // answers into those flags.
                default:
                    return false;
            }
        }

        // Returns all of the database connection options for this connection.
        public DbOption GetDbOption()
        {
            return connection.qp();
        }

        // Returns the instance of the next IDataAccess layer.
        public IDataAccess GetNext()
        {
            return next;
        }

        // Returns the integer code representing the transaction isolation level for this connection.
        public int GetIsolationLevel()
        {
            // With no next layer the isolation level is reported as 0; GetAutoCommit below reports
            // false the same way.
            if (next != null)
            {
                return next.GetIsolationLevel();
            }

            return 0;
        }

        // Returns true if autocommit is enabled for the connection, otherwise false.
        public bool GetAutoCommit()
        {
            if (next != null)
            {
                return next.GetAutoCommit();
            }

            return false;
        }

        // Returns an array of CatalogInfo objects representing the visible catalogs for the connection.
        public CatalogInfo[] GetCatalogs()
        {
            // With no next layer every metadata method returns an empty array and never touches
            // the shared cache.
            if (next == null)
            {
                return new CatalogInfo[0];
            }

            CatalogInfo[] catalogs;

            // LoadCacheFlags fills this flag from the schema caching setting, so turning schema
            // caching off also sends catalog requests straight to next.
            if (metadataSchema.O)
            {
                // Every cached method calls F on the entry before its first read.
                MetadataCacheEntry databaseMetadataAccessLayerInstance = GetOrCreateEntry();
                databaseMetadataAccessLayerInstance.F();
                catalogs = databaseMetadataAccessLayerInstance.L();
                // A non-null cached array is returned at once. A null means the entry holds no
                // answer yet, and the request goes on to next.
                if (catalogs != null) { return catalogs; }

                // Threads that get the same lock object from K for this query wait here while one
                // of them calls next, so next is not asked twice for the same query.
                object queryLock = databaseMetadataAccessLayerInstance.K(
                    MetadataKind.Catalogs, 
                    null, 
                    null, 
                    null);

                lock (queryLock)
                {
                    // Read again inside the lock, because a thread that held it earlier may have
                    // filled the entry while this one waited.
                    catalogs = databaseMetadataAccessLayerInstance.L();
                    if (catalogs != null) { return catalogs; }

                    if (verboseLogging)
                    {
                        Console.Out.WriteLine("MetadataQuery: calling next getCatalogs");
                    }

                    catalogs = next.GetCatalogs();

                    // Every cached method takes the K lock first and the h lock inside it, and
                    // writes to the entry only while holding both.
                    object METADATA_LOCK_OBJECT = databaseMetadataAccessLayerInstance.h(
                        MetadataKind.Catalogs, 
                        null, 
                        null, 
                        null);

                    lock (METADATA_LOCK_OBJECT)
                    {
                        // Catalogs are stored as returned, even an empty array, and the list is
                        // then marked Complete with no catalog, schema or name.
                        databaseMetadataAccessLayerInstance.h(catalogs);
                        databaseMetadataAccessLayerInstance.C(MetadataKind.Catalogs, null, null, CacheOperation.Complete);
                    }
                }
            }
            else
            {
                // Uncached path: the answer comes straight from next and nothing is written to the
                // entry. The other metadata methods follow the same pattern.
                if (verboseLogging)
                {
                    Console.Out.WriteLine("MetadataQuery: calling next getCatalogs");
                }

                catalogs = next.GetCatalogs();
            }

            return catalogs;
        }

        // Returns an array of SchemaInfo objects representing the visible schemas within the specified catalog for the connection.
        public SchemaInfo[] GetSchemas(string catalog)
        {
            if (next == null)
            {
                return new SchemaInfo[0];
            }

            SchemaInfo[] schemas;

            // Controlled by the schema caching setting through its own flag, which holds the same
            // value as the catalog flag.
            if (metadataSchema.I)
            {
                MetadataCacheEntry databaseMetadataAccessLayerInstance = GetOrCreateEntry();
                databaseMetadataAccessLayerInstance.F();
                schemas = databaseMetadataAccessLayerInstance.E(catalog);
                if (schemas != null) { return schemas; }

                // Synchronize all threads requesting this metadata query.
                object queryLock = databaseMetadataAccessLayerInstance.K(
                    MetadataKind.Schemas, 
                    catalog, 
                    null, 
                    null);
                lock (queryLock)
                {
                    // ReCheck the cache in case another thread filled the cache by the time this RC was able to request the metadata.
                    schemas = databaseMetadataAccessLayerInstance.E(catalog);
                    if (schemas != null) { return schemas; }

                    if (verboseLogging)
                    {
                        Console.Out.WriteLine(String.Format("MetadataQuery: calling next getSchemas({0})", catalog));
                    }

                    // next must return an array here, even when it is empty, because its Length is
                    // read below.
                    schemas = next.GetSchemas(catalog);

                    object METADATA_LOCK_OBJECT = databaseMetadataAccessLayerInstance.h(MetadataKind.Schemas, catalog, null, null);
                    lock (METADATA_LOCK_OBJECT)
                    {
                        // An empty answer stores nothing and leaves the catalog mark alone. The
                        // schema list for this catalog is still marked Complete below.
                        if (schemas.Length > 0)
                        {
                            bool supportsMultipleCatalogs = connection.xf(DbOptions.SupportsMultipleCatalogs, false);
                            databaseMetadataAccessLayerInstance.q(catalog, schemas);
                            // Example: GetSchemas("Sales") on a source that supports multiple
                            // catalogs marks the catalog list Partial, since one catalog's schemas
                            // tell nothing of the others. With a null catalog, or on a
                            // single-catalog source, the mark is Complete.
                            databaseMetadataAccessLayerInstance.C(
                                MetadataKind.Catalogs, 
                                null, 
                                null, 
                                catalog != null && supportsMultipleCatalogs ? CacheOperation.Partial : CacheOperation.Complete);
                        }

                        databaseMetadataAccessLayerInstance.C(MetadataKind.Schemas, catalog, null, CacheOperation.Complete);
                    }
                }
            }
            else
            {
                if (verboseLogging)
                {
                    Console.Out.WriteLine(String.Format("MetadataQuery: calling next getSchemas({0})", catalog));
                }

                schemas = next.GetSchemas(catalog);
            }

            return schemas;
        }

        // Returns an array of TableInfo objects representing the visible tables within the specified catalog and schema for the connection.
        public TableInfo[] GetTables(string catalog, string schema, string tableName)
        {
            if (next == null)
            {
                return new TableInfo[0];
            }

            TableInfo[] tables;

            // Controlled by the table caching setting; GetViews reads a separate flag that holds
            // the same value.
            if (metadataSchema.W)
            {
                MetadataCacheEntry databaseMetadataAccessLayerInstance = GetOrCreateEntry();
                databaseMetadataAccessLayerInstance.F();
                tables = databaseMetadataAccessLayerInstance.F(catalog, schema, tableName);
                if (tables != null) { return tables; }

                object queryLock = databaseMetadataAccessLayerInstance.K(
                    MetadataKind.Tables, 
                    catalog, 
                    schema, 
                    tableName);
                lock (queryLock)
                {
                    // ReCheck the cache in case another thread filled the cache by the time this was able to request the metadata.
                    tables = databaseMetadataAccessLayerInstance.F(catalog, schema, tableName);
                    if (tables != null) { return tables; }

                    if (verboseLogging)
                    {
                        Console.Out.WriteLine(String.Format("MetadataQuery: calling next getTables({0}, {1}, {2})", catalog, schema, tableName));
                    }

                    // As with schemas, next must return an array, because Length is read below.
                    tables = next.GetTables(catalog, schema, tableName);

                    object METADATA_LOCK_OBJECT = databaseMetadataAccessLayerInstance.h(MetadataKind.Tables, catalog, schema, tableName);
                    lock (METADATA_LOCK_OBJECT)
                    {
                        if (tables.Length > 0)
                        {
                            // Neither the store nor the Tables mark receives tableName. A name
                            // filter shows up only as a Partial mark.
                            databaseMetadataAccessLayerInstance.h(catalog, schema, tables);
                            // QueryFullMetadata is cast to string[] and searched with LINQ
                            // Contains, which needs an exact, case-sensitive "Tables". When it is
                            // present, catalogs and schemas are marked Complete with a null
                            // catalog. Otherwise each mark depends on whether the source supports
                            // more than one catalog or schema.
                            if (((string[])connection.GetDbOption(DbOptions.QueryFullMetadata)).Contains("Tables"))
                            {
                                databaseMetadataAccessLayerInstance.C(MetadataKind.Catalogs, null, null, CacheOperation.Complete);
                                databaseMetadataAccessLayerInstance.C(MetadataKind.Schemas, null, null, CacheOperation.Complete);
                            }
                            else
                            {
                                bool supportsMultipleCatalogs = connection.xf(DbOptions.SupportsMultipleCatalogs, false);
                                bool supportsMultipleSchemas = connection.xf(DbOptions.SupportsMultipleSchemas, false);
                                databaseMetadataAccessLayerInstance.C(MetadataKind.Catalogs, null, null, supportsMultipleCatalogs ? CacheOperation.Partial : CacheOperation.Complete);
                                // In this branch the schema mark is keyed by the requested
                                // catalog, while the full-metadata branch marks schemas with a
                                // null catalog.
                                databaseMetadataAccessLayerInstance.C(MetadataKind.Schemas, catalog, null, supportsMultipleSchemas ? CacheOperation.Partial : CacheOperation.Complete);
                            }
                        }

                        // Example: GetTables("Sales", "dbo", "Orders") marks the Sales/dbo tables
                        // Partial, and GetTables("Sales", "dbo", null) marks them Complete. The
                        // mark is written even when next returned no tables.
                        databaseMetadataAccessLayerInstance.C(MetadataKind.Tables, catalog, schema, tableName != null ? CacheOperation.Partial : CacheOperation.Complete);
                    }
                }
            }
            else
            {
                if (verboseLogging)
                {
                    Console.Out.WriteLine(String.Format("MetadataQuery: calling next getTables({0}, {1}, {2})", catalog, schema, tableName));
                }

                tables = next.GetTables(catalog, schema, tableName);
            }

            return tables;
        }

        // Returns an array of TableInfo objects representing the visible tables within the specified catalog and schema for the connection, it accepts a TableType array for which tables should be returned
        public TableInfo[] GetTablesWithTypes(string catalog, string schema, string tableName, string[] types)
        {
            if (next == null)
            {
                return new TableInfo[0];
            }

            TableInfo[] tables;

            // Lookups and stores are keyed by catalog, schema and name only, with no types, so
            // only unfiltered requests (types == null) use the cache. A type-filtered request
            // always goes to next.
            if (metadataSchema.W && types == null)
            {
                MetadataCacheEntry databaseMetadataAccessLayerInstance = GetOrCreateEntry();
                databaseMetadataAccessLayerInstance.F();
                tables = databaseMetadataAccessLayerInstance.F(catalog, schema, tableName);
                if (tables != null) { return tables; }

                object queryLock = databaseMetadataAccessLayerInstance.K(
                    MetadataKind.Tables, 
                    catalog, 
                    schema, 
                    tableName);
                lock (queryLock)
                {
                    // ReCheck the cache in case another thread filled the cache by the time this RC was able to request the metadata.
                    tables = databaseMetadataAccessLayerInstance.F(catalog, schema, tableName);
                    if (tables != null) { return tables; }

                    if (verboseLogging)
                    {
                        Console.Out.WriteLine(String.Format("MetadataQuery: calling next getTables({0}, {1}, {2})", catalog, schema, tableName));
                    }

                    
                    // Only a ITypedTableSource next layer can filter by type. Any other layer gets a
                    // plain GetTables call and the types are dropped.
                    if (next is ITypedTableSource)
                    {
                        // Inside this branch types is always null, so a typed source receives a
                        // null filter.
                        tables = ((ITypedTableSource)next).GetTablesWithTypes(catalog, schema, tableName, types);
                    }
                    else
                    {
                        tables = next.GetTables(catalog, schema, tableName);
                    }

                    object METADATA_LOCK_OBJECT = databaseMetadataAccessLayerInstance.h(MetadataKind.Tables, catalog, schema, tableName);
                    lock (METADATA_LOCK_OBJECT)
                    {
                        if (tables.Length > 0)
                        {
                            // The same store and marks as GetTables, so both methods read and fill
                            // one table list in the entry.
                            databaseMetadataAccessLayerInstance.h(catalog, schema, tables);
                            if (((string[])connection.GetDbOption(DbOptions.QueryFullMetadata)).Contains("Tables"))
                            {
                                databaseMetadataAccessLayerInstance.C(MetadataKind.Catalogs, null, null, CacheOperation.Complete);
                                databaseMetadataAccessLayerInstance.C(MetadataKind.Schemas, null, null, CacheOperation.Complete);
                            }
                            else
                            {

                                bool supportsMultipleCatalogs = connection.xf(DbOptions.SupportsMultipleCatalogs, false);
                                bool supportsMultipleSchemas = connection.xf(DbOptions.SupportsMultipleSchemas, false);
                                databaseMetadataAccessLayerInstance.C(MetadataKind.Catalogs, null, null, supportsMultipleCatalogs ? CacheOperation.Partial : CacheOperation.Complete);
                                databaseMetadataAccessLayerInstance.C(MetadataKind.Schemas, catalog, null, supportsMultipleSchemas ? CacheOperation.Partial : CacheOperation.Complete);
                            }
                        }

                        databaseMetadataAccessLayerInstance.C(MetadataKind.Tables, catalog, schema, tableName != null ? CacheOperation.Partial : CacheOperation.Complete);
                    }
                }
            }
            else
            {
                if (verboseLogging)
                {
                    Console.Out.WriteLine(String.Format("MetadataQuery: calling next getTables({0}, {1}, {2})", catalog, schema, tableName));
                }

                // Caching off, or a types filter given: next answers directly. A next layer that
                // is not an ITypedTableSource never sees the filter.
                if (next is ITypedTableSource)
                {
                    tables = ((ITypedTableSource)next).GetTablesWithTypes(catalog, schema, tableName, types);
                }
                else
                {
                    tables = next.GetTables(catalog, schema, tableName);
                }
            }

            return tables;
        }

        // Returns an array of TableInfo objected representing the visible views within the specified catalog and schema for the connection.
        public TableInfo[] GetViews(string catalog, string schema, string tableName)
        {
            if (next == null)
            {
                return new TableInfo[0];
            }

            TableInfo[] views;

            // Controlled by the table caching setting through the flag LoadCacheFlags sets beside
            // the table flag.
            if (metadataSchema.x)
            {
                MetadataCacheEntry databaseMetadataAccessLayerInstance = GetOrCreateEntry();
                databaseMetadataAccessLayerInstance.F();
                views = databaseMetadataAccessLayerInstance.g(catalog, schema, tableName);
                if (views != null) { return views; }

                object queryLock = databaseMetadataAccessLayerInstance.K(
                    MetadataKind.Views, 
                    catalog, 
                    schema, 
                    tableName);
                lock (queryLock)
                {
                    // ReCheck the cache in case another thread filled the cache by the time this RC was able to request the metadata.
                    views = databaseMetadataAccessLayerInstance.g(catalog, schema, tableName);
                    if (views != null) { return views; }

                    if (verboseLogging)
                    {
                        Console.Out.WriteLine(String.Format("MetadataQuery: calling next getViews({0}, {1}, {2})", catalog, schema, tableName));
                    }

                    views = next.GetViews(catalog, schema, tableName);

                    object METADATA_LOCK_OBJECT = databaseMetadataAccessLayerInstance.h(MetadataKind.Views, catalog, schema, tableName);
                    lock (METADATA_LOCK_OBJECT)
                    {
                        if (views.Length > 0)
                        {
                            // Views are stored through R. Unlike tables, when QueryFullMetadata
                            // lacks "Views" no catalog or schema mark is written at all.
                            databaseMetadataAccessLayerInstance.R(catalog, schema, views);

                            if (((string[])connection.GetDbOption(DbOptions.QueryFullMetadata)).Contains("Views"))
                            {
                                databaseMetadataAccessLayerInstance.C(MetadataKind.Catalogs, null, null, CacheOperation.Complete);
                                databaseMetadataAccessLayerInstance.C(MetadataKind.Schemas, null, null, CacheOperation.Complete);
                            }
                        }
                        // The same rule as tables: a given name marks the list Partial, a null
                        // name marks it Complete.
                        databaseMetadataAccessLayerInstance.C(MetadataKind.Views, catalog, schema, tableName != null ? CacheOperation.Partial : CacheOperation.Complete);
                    }
                }
            }
            else
            {
                if (verboseLogging)
                {
                    Console.Out.WriteLine(String.Format("MetadataQuery: calling next getViews({0}, {1}, {2})", catalog, schema, tableName));
                }

                views = next.GetViews(catalog, schema, tableName);
            }

            return views;
        }

        // Returns an array of SpInfo objects representing the stored procedures within the specified catalog and schema for the connection.
        public SpInfo[] GetProcedures(string catalog, string schema, string procName)
        {
            if (next == null)
            {
                return new SpInfo[0];
            }

            SpInfo[] procedures;

            // Controlled by the procedure caching setting, read through xx in caching.
            if (metadataSchema.q)
            {
                MetadataCacheEntry databaseMetadataAccessLayerInstance = GetOrCreateEntry();
                databaseMetadataAccessLayerInstance.F();
                procedures = databaseMetadataAccessLayerInstance.p(catalog, schema, procName);
                if (procedures != null) { return procedures; }

                object queryLock = databaseMetadataAccessLayerInstance.K(
                    MetadataKind.Procedures, 
                    catalog, 
                    schema, 
                    procName);
                lock (queryLock)
                {
                    // ReCheck the cache in case another thread filled the cache by the time this RC was able to request the metadata.
                    procedures = databaseMetadataAccessLayerInstance.p(catalog, schema, procName);
                    if (procedures != null) { return procedures; }

                    if (verboseLogging)
                    {
                        Console.Out.WriteLine(String.Format("MetadataQuery: calling next getProcedures({0}, {1}, {2})", catalog, schema, procName));
                    }

                    procedures = next.GetProcedures(catalog, schema, procName);

                    object METADATA_LOCK_OBJECT = databaseMetadataAccessLayerInstance.h(MetadataKind.Procedures, catalog, schema, procName);
                    lock (METADATA_LOCK_OBJECT)
                    {
                        // Stored with no Length check, so an empty procedure list is written too.
                        // It is then marked Partial when procName was given and Complete
                        // otherwise.
                        databaseMetadataAccessLayerInstance.u(catalog, schema, procedures);
                        databaseMetadataAccessLayerInstance.C(MetadataKind.Procedures, catalog, schema, procName != null ? CacheOperation.Partial : CacheOperation.Complete);
                    }
                }
            }
            else
            {
                if (verboseLogging)
                {
                    Console.Out.WriteLine(String.Format("MetadataQuery: calling next getProcedures({0}, {1}, {2})", catalog, schema, procName));
                }

                procedures = next.GetProcedures(catalog, schema, procName);
            }

            return procedures;
        }

        // Returns an array of ColumnInfo objects representing the columns within the specified catalog, schema, and table for the connection.
        public ColumnInfo[] GetColumns(string catalog, string schema, string tableName)
        {
            if (next == null)
            {
                return new ColumnInfo[0];
            }

            ColumnInfo[] columns;

            // Controlled by the "cachemetadatatablecolumns" setting.
            if (metadataSchema.r)
            {
                MetadataCacheEntry databaseMetadataAccessLayerInstance = GetOrCreateEntry();
                databaseMetadataAccessLayerInstance.F();

                columns = databaseMetadataAccessLayerInstance.C(catalog, schema, tableName);
                if (columns != null)
                {
                    return columns;
                }

                object queryLock = databaseMetadataAccessLayerInstance.K(
                    MetadataKind.Columns, 
                    catalog, 
                    schema, 
                    tableName);
                lock (queryLock)
                {
                    columns = databaseMetadataAccessLayerInstance.C(catalog, schema, tableName);
                    if (columns != null)
                    {
                        return columns;
                    }

                    if (verboseLogging)
                    {
                        Console.Out.WriteLine(String.Format("MetadataQuery: calling next getColumns({0}, {1}, {2})", catalog, schema, tableName));
                    }

                    columns = next.GetColumns(catalog, schema, tableName);

                    // When AllowListExtraColumns is on, the result is split by table. Every
                    // table's columns are cached, and only the columns that match the request are
                    // returned to the caller.
                    bool allowListExtraColumns = connection.xf(DbOptions.AllowListExtraColumns, false);

                    object METADATA_LOCK_OBJECT = databaseMetadataAccessLayerInstance.h(MetadataKind.Columns, catalog, schema, tableName);
                    lock (METADATA_LOCK_OBJECT)
                    {
                        if (allowListExtraColumns)
                        {
                            columns = addAllTablesToCacheFromColumnsResult(columns, databaseMetadataAccessLayerInstance, catalog, schema, tableName);
                        }
                        else
                        {
                            // Otherwise the whole array is stored under the requested catalog,
                            // schema and table. No completeness mark is written for columns,
                            // indexes or procedure parameters.
                            databaseMetadataAccessLayerInstance.G(catalog, schema, tableName, columns);
                        }
                    }
                }
            }
            else
            {
                if (verboseLogging)
                {
                    Console.Out.WriteLine(String.Format("MetadataQuery: calling next getColumns({0}, {1}, {2})", catalog, schema, tableName));
                }

                columns = next.GetColumns(catalog, schema, tableName);

                bool allowListExtraColumns = connection.xf(DbOptions.AllowListExtraColumns, false);

                if (allowListExtraColumns)
                {
                    // With caching off the result is still narrowed. Passing a null entry skips
                    // the stores but keeps the same filtering.
                    columns = addAllTablesToCacheFromColumnsResult(columns, null, catalog, schema, tableName);
                }
            }

            return columns;
        }

        // Returns an array of IndexInfo objects representing the indexes within the specified catalog, schema, and table for the connection.
        public IndexInfo[] GetIndexes(string catalog, string schema, string tableName)
        {
            if (next == null)
            {
                return new IndexInfo[0];
            }

            IndexInfo[] indexes;

            // Controlled by the index caching setting, whose singular and plural property names
            // are read in caching.
            if (metadataSchema.L)
            {
                MetadataCacheEntry databaseMetadataAccessLayerInstance = GetOrCreateEntry();
                databaseMetadataAccessLayerInstance.F();

                indexes = databaseMetadataAccessLayerInstance.A(catalog, schema, tableName);
                if (indexes != null)
                {
                    return indexes;
                }

                object queryLock = databaseMetadataAccessLayerInstance.K(
                    MetadataKind.Indexes, 
                    catalog, 
                    schema, 
                    tableName);
                lock (queryLock)
                {
                    indexes = databaseMetadataAccessLayerInstance.A(catalog, schema, tableName);
                    if (indexes != null)
                    {
                        return indexes;
                    }

                    if (verboseLogging)
                    {
                        Console.Out.WriteLine(String.Format("MetadataQuery: calling next getIndexes({0}, {1}, {2})", catalog, schema, tableName));
                    }

                    indexes = next.GetIndexes(catalog, schema, tableName);

                    object METADATA_LOCK_OBJECT = databaseMetadataAccessLayerInstance.h(MetadataKind.Indexes, catalog, schema, tableName);
                    lock (METADATA_LOCK_OBJECT)
                    {
                        // Indexes are stored as returned under the requested table, with no Length
                        // check.
                        databaseMetadataAccessLayerInstance.B(catalog, schema, tableName, indexes);
                    }
                }
            }
            else
            {
                if (verboseLogging)
                {
                    Console.Out.WriteLine(String.Format("MetadataQuery: calling next getIndexes({0}, {1}, {2})", catalog, schema, tableName));
                }

                indexes = next.GetIndexes(catalog, schema, tableName);
            }

            return indexes;
        }

        // Returns an array of SpParameterInfo objects representing all the stored procedure parameters within the specified catalog, schema, and procedure for the connection.
        public SpParameterInfo[] GetProcedureParameters(string catalog, string schema, string procName)
        {
            if (next == null)
            {
                return new SpParameterInfo[0];
            }

            SpParameterInfo[] spParameters;

            // Controlled by the "cachemetadataprocedureparameters" setting.
            if (metadataSchema.J)
            {
                MetadataCacheEntry databaseMetadataAccessLayerInstance = GetOrCreateEntry();
                databaseMetadataAccessLayerInstance.F();

                spParameters = databaseMetadataAccessLayerInstance.O(catalog, schema, procName);
                if (spParameters != null)
                {
                    return spParameters;
                }
                object queryLock = databaseMetadataAccessLayerInstance.K(
                    MetadataKind.ProcedureParameters, 
                    catalog, 
                    schema, 
                    procName);
                lock (queryLock)
                {
                    spParameters = databaseMetadataAccessLayerInstance.O(catalog, schema, procName);
                    if (spParameters != null)
                    {
                        return spParameters;
                    }

                    if (verboseLogging)
                    {
                        Console.Out.WriteLine(String.Format("MetadataQuery: calling next getProcedureParameters({0}, {1}, {2})", catalog, schema, procName));
                    }

                    spParameters = next.GetProcedureParameters(catalog, schema, procName);

                    object METADATA_LOCK_OBJECT = databaseMetadataAccessLayerInstance.h(MetadataKind.ProcedureParameters, catalog, schema, procName);
                    lock (METADATA_LOCK_OBJECT)
                    {
                        // Parameters are stored under the requested procedure name exactly as next
                        // returned them.
                        databaseMetadataAccessLayerInstance.R(catalog, schema, procName, spParameters);
                    }
                }
            }
            else
            {
                if (verboseLogging)
                {
                    Console.Out.WriteLine(String.Format("MetadataQuery: calling next getProcedureParameters({0}, {1}, {2})", catalog, schema, procName));
                }

                spParameters = next.GetProcedureParameters(catalog, schema, procName);
            }

            return spParameters;
        }

        // Forwards the query to the next layer; no result set is returned by this layer.
        public IResultSet PrepareQuery(SQLQuery query)
        {
            // Whatever next returns is dropped, so callers of this layer always get null.
            // ExecuteQuery below behaves the same way.
            if (next != null)
            {
                next.PrepareQuery(query);
            }

            return null;
        }

        // Forwards the query to the next layer; no result set is returned by this layer.
        public IResultSet ExecuteQuery(SQLQuery query, QueryParameterCollection parameters, int timeout)
        {
            if (next != null)
            {
                next.ExecuteQuery(query, parameters, timeout);
            }

            return null;
        }

        // Test connection.
        public void TestConnection()
        {
            if (next != null)
            {
                next.TestConnection();
            }
        }

        // Connect to the data source.
        public void Connect()
        {
            if (next != null)
            {
                next.Connect();
            }
        }

        // Disconnect from the data source.
        public void Disconnect()
        {
            if (next != null)
            {
                next.Disconnect();
            }
        }

        // Rollback any uncommitted transaction and return the connection to its initial state.
        public void Reset()
        {
            if (next != null)
            {
                next.Reset();
            }
        }

        // Enable or disable autocommit.
        public void SetAutoCommit(bool value)
        {
            if (next != null)
            {
                next.SetAutoCommit(value);
            }
        }

        // BeginTransaction.
        public void BeginTransaction()
        {
            if (next != null)
            {
                next.BeginTransaction();
            }
        }

        // Commit the transaction.
        public void CommitTransaction()
        {
            if (next != null)
            {
                next.CommitTransaction();
            }
        }

        // Rollback any pending transaction.
        public void RollbackTransaction()
        {
            if (next != null)
            {
                next.RollbackTransaction();
            }
        }

        // Set the transaction isolation level to be used by the connection.
        public void SetIsolationLevel(int value)
        {
            if (next != null)
            {
                next.SetIsolationLevel(value);
            }
        }

        /// <summary>
        /// Works on the entry for this instance's key under the shared lock and calls q on it. When
        /// the map has no entry for the key, for example right after ResetSharedEntries, nothing
        /// happens.
        /// </summary>
        public void RefreshCacheEntry()
        {
            lock (metadataSchemaCacheLock)
            {
                if (metadataSchemaCache.ContainsKey(cacheKey))
                {
                    MetadataCacheEntry lSchemaCacheMetadata = metadataSchemaCache.m(cacheKey);
                    lSchemaCacheMetadata.q();
                }
            }
        }

        /// <summary>
        /// Evaluates caching once per switch group and copies each answer into the flags the
        /// metadata methods read. The schema answer goes into both O and I, and the table answer
        /// into both x and W. Columns, procedures, procedure parameters and indexes get one answer
        /// each. The constructor stores the result once per instance.
        /// </summary>
        public static CacheFlags LoadCacheFlags(ConnectionHandle dataConnection)
        {
            CacheFlags cacheInformation = new CacheFlags();

            cacheInformation.O = cacheInformation.I = caching(MetadataKind.Schemas, dataConnection);
            cacheInformation.x = cacheInformation.W = caching(MetadataKind.Tables, dataConnection);
            cacheInformation.r = caching(MetadataKind.Columns, dataConnection);
            cacheInformation.q = caching(MetadataKind.Procedures, dataConnection);
            cacheInformation.J = caching(MetadataKind.ProcedureParameters, dataConnection);
            cacheInformation.L = caching(MetadataKind.Indexes, dataConnection);

            return cacheInformation;
        }

        /// <summary>
        /// Groups the columns by table and stores each group in the entry under the catalog, schema
        /// and table of its first column, when an entry is given. It returns only the groups that
        /// match the request. A null or empty filter argument matches anything; a given one must
        /// match by ordinal, case-sensitive string.Equals. Example: a request for "Orders" that
        /// gets back columns of Orders and Customers caches both tables and returns only the Orders
        /// columns.
        /// </summary>
        private ColumnInfo[] addAllTablesToCacheFromColumnsResult(ColumnInfo[] columns, MetadataCacheEntry cacheAccessLayerInstance, string catalog, string schema, string tableName)
        {
            ExpressionList<ColumnInfo> listOfRequestedColumns = new ExpressionList<ColumnInfo>();
            GroupedColumnDictionary<string, ExpressionList<ColumnInfo>> matrixOfUniqueTableNames = sortColumnArrayIntoUniqueTableNames(columns);

            // For each unique table in the column list created above to loop over and add the unique catalog, schema, and table names.
            foreach (string lUniqueTableName in matrixOfUniqueTableNames.Keys) {
                // Each group was created holding one column, so ItemAt(0) always exists.
                ExpressionList<ColumnInfo> thisUniqueTableColumns = matrixOfUniqueTableNames.NV(lUniqueTableName);

                if (cacheAccessLayerInstance != null)
                {
                    cacheAccessLayerInstance.G(thisUniqueTableColumns.ItemAt(0).GetCatalogName(), thisUniqueTableColumns.ItemAt(0).GetSchemaName(), thisUniqueTableColumns.ItemAt(0).GetTableName(), thisUniqueTableColumns.ToTypedArray(typeof(ColumnInfo)));
                }

                if (
                    // If the caller does not specify a Catalog
                    (string.IsNullOrEmpty(catalog) || catalog.Equals(thisUniqueTableColumns.ItemAt(0).GetCatalogName()))
                    // And the caller does not specify a schema or the specified schema name is the same as the actual schema name.
                    && (string.IsNullOrEmpty(schema) || schema.Equals(thisUniqueTableColumns.ItemAt(0).GetSchemaName()))
                    // And the caller does not specify a table name or the specified table name is the same as the actual table name.
                    && (string.IsNullOrEmpty(tableName) || tableName.Equals(thisUniqueTableColumns.ItemAt(0).GetTableName()))
                  )
                {
                    // Then append the table's columns to the subset of columns the caller originally asked for.
                    listOfRequestedColumns.AddRange(thisUniqueTableColumns);
                }
            }

            // When no group matches, an empty array is returned even though next returned columns.
            return listOfRequestedColumns.ToTypedArray(typeof(ColumnInfo));
        }

        /// <summary>
        /// Builds one list per table key and keeps the input order of the columns within each list.
        /// Keys are compared with CurrentCultureIgnoreCase, so keys that differ only in letter case
        /// fall into one list.
        /// </summary>
        private GroupedColumnDictionary<string, ExpressionList<ColumnInfo>> sortColumnArrayIntoUniqueTableNames(ColumnInfo[] columns)
        {
            GroupedColumnDictionary<string, ExpressionList<ColumnInfo>> sortedMatrixOfColumns = new GroupedColumnDictionary<string, ExpressionList<ColumnInfo>>(StringComparer.CurrentCultureIgnoreCase);
            foreach (ColumnInfo lColumn in columns)
            {
                string tableKey = MetadataCacheEntry.m(lColumn.GetCatalogName(), lColumn.GetSchemaName(), lColumn.GetTableName());

                // If the key exists in the matrix then add the column to the bottom of the list.
                if (sortedMatrixOfColumns.ContainsKey(tableKey))
                {
                    sortedMatrixOfColumns.NV(tableKey).Add(lColumn);
                }
                else
                {
                    // If the key does not exists then create a new list and add it to the column to the first result
                    ExpressionList<ColumnInfo> resultMatrix = new ExpressionList<ColumnInfo>();
                    resultMatrix.Add(lColumn);
                    sortedMatrixOfColumns.fw(tableKey, resultMatrix);
                }
            }

            return sortedMatrixOfColumns;
        }

        // Determines the schema cache duration from the "schemacacheduration" connection property.
        // If the property is not defined use the default value.
        private int getCacheDuration(int defaultQueryCacheTimeIng)
        {
            // Example: "600" gives 600, and an empty or missing property gives the default. "ten"
            // is passed to xa with the message and 3, then gives the default. Negative numbers
            // pass through unchanged. Only FormatException is caught, so an out-of-range value
            // such as "3000000000" raises OverflowException to the constructor.
            string schemaCacheDuration = connection.GetConnectionProperty("schemacacheduration");

            if (string.IsNullOrEmpty(schemaCacheDuration)) {
                return defaultQueryCacheTimeIng;
            }

            try
            {
                return System.Convert.ToInt32(schemaCacheDuration);
            }
            catch (FormatException)
            {
                connection.xa("The QueryCache property requires a numeric value.", 3);
            }

            return defaultQueryCacheTimeIng;
        }

        /// <summary>
        /// Builds the key on the first call and keeps it in cacheKey. An empty field is treated
        /// like an unset one and leads to a rebuild.
        /// </summary>
        private string getCacheSchemaKey()
        {
            if (string.IsNullOrEmpty(cacheKey))
            {
                cacheKey = concatAllConnectionProperties();
            }

            return cacheKey;
        }

        // Concatenates the connection options into a string the string will be used 
        // as a key in a hashmap to ensure query caches are not reused with conflicting connection options.
        private string concatAllConnectionProperties()
        {
            // Starts from connection.L(true) and appends one ";name=hash" segment for each
            // property whose value is not a string. String-valued properties add nothing. Example:
            // with base "X" and an int property Port = 8080, the key becomes "X;Port=8080", since
            // Int32.GetHashCode returns the value itself, and "X;PORT=8080" after upper-casing.
            // The segments follow the enumeration order.
            string uniqueConnectionIdentifier = connection.L(true);

            ItemEnumerator<string> propertyNames = connection.ListConnectionPropertyNames().CreateEnumerator();
            try
            {
                while (propertyNames.MoveNext())
                {
                    string lPropertyName = propertyNames.Current;

                    // Exclude these properties from being used that begin with _persist_
                    if (lPropertyName.StartsWith("_persist_"))
                    {
                        continue;
                    }

                    object lPropertyValue = connection.C(lPropertyName);

                    if (!(lPropertyValue is string))
                    {
                        uniqueConnectionIdentifier = uniqueConnectionIdentifier
                            + ";"
                            + lPropertyName
                            + "="
                            + lPropertyValue.GetHashCode();

                        continue;
                    }
                }
            }
            finally
            {
                // Disposed in finally, so the enumerator is released even when reading a property
                // throws.
                if (propertyNames != null)
                {
                    ((IDisposable)propertyNames).Dispose();
                }
            }

            // ToUpper uses the current culture and makes keys that differ only in letter case
            // share one entry.
            return uniqueConnectionIdentifier.ToUpper();
        }

        // Service variables.
        private static bool verboseLogging = false;
        /// <summary>
        /// Shared by every instance in the process, with one entry per connection key.
        /// GetOrCreateEntry reads it without the lock, while the swap in ResetSharedEntries and the
        /// insertion in GetOrCreateEntry both hold metadataSchemaCacheLock.
        /// </summary>
        private static KeyIndexMap<string, MetadataCacheEntry> metadataSchemaCache = new KeyIndexMap<string, MetadataCacheEntry>();
        /// <summary>
        /// readonly, so the lock object stays the same even when the map it guards is replaced.
        /// </summary>
        private static readonly object metadataSchemaCacheLock = new object();

        /// <summary>
        /// Passed to every MetadataCacheEntry this instance creates; the constructor reads it from
        /// "schemacacheduration".
        /// </summary>
        private int cacheDuration;
        /// <summary>
        /// When null, the forwarding and metadata methods return an empty array, null, 0 or false,
        /// or do nothing.
        /// </summary>
        private IDataAccess next;
        /// <summary>
        /// Per-kind switches that LoadCacheFlags sets in the constructor. Each metadata method
        /// reads one of them to choose between the cached and the direct path.
        /// </summary>
        private CacheFlags metadataSchema;

        /// <summary>
        /// Set by the first getCacheSchemaKey call. The constructor, GetOrCreateEntry and
        /// RefreshCacheEntry all use it as the map key.
        /// </summary>
        protected internal string cacheKey;
        /// <summary>
        /// The constructor's argument after the cast. Every property read, option lookup and entry
        /// name comes from it.
        /// </summary>
        protected internal ConnectionHandle connection;
    }
}
