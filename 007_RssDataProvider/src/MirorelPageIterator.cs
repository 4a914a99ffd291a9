/*
 * Runs a query through QueryFactory and reads rows from it, while limiting how many iterators run
 * at once for each connection and query. Prepare takes a permit from a semaphore named
 * "userconnection:queryId", sized by the connection's MaxThreads property. It also takes a slot
 * number from the connection's PageSlotPool and passes it to the query as "iterator@key".
 * ReadPages collects the rows and returns both the permit and the slot in its finally block. The
 * static semaphores and pools tables are shared by all instances, and each is guarded by locking
 * the table itself.
 */
using System;

using EvdeFen.Sql;

namespace RssDataProvider {
sealed internal class MirorelPageIterator: PageIteratorBase {

    private PageListener listener=null;
    private PageReader rs=null;

    // ID of the query run by the iterator. Empty if there is no query.
    private string queryId;

    /// <summary>
    /// Slot number taken from the connection's PageSlotPool in Prepare and handed back in
    /// ReadPages.
    /// </summary>
    private int key;

    public MirorelPageIterator(QueryContext iMeta, ConfigSource config, System.Object sqlObj, ColumnMap parameters, SQLQuery query, PageListener connection):base(iMeta, config, sqlObj, parameters) {
        listener = connection;
        if( query != null) {
            queryId = query.GetQueryId();
        } else {
            // With an empty id, every query-less iterator on a connection shares the one semaphore
            // named "userconnection:".
            queryId = "";
        }
    }

    public override void Prepare() {
        // The slot is taken before the result set is built and is handed back in the finally of
        // ReadPages, or at once if Prepare fails, so a successful Prepare must be followed by ReadPages.
        key = AcquireSemaphoreNum(_connection, queryId);
        try {

        ProviderInfo sqlStatement = null;
        ColumnMap params0 = null;

        // A string is parsed into a statement and an IOperation is used as is; any other object
        // leaves sqlStatement and params0 null.
        if( servicesObj is string ) {
            sqlStatement = QueryFactory.parse((string) servicesObj);
        }
        if( sqlStatement != null || servicesObj is IOperation ) {
            params0 = parameters;
            if( params0 == null ) params0 = new ColumnMap();
            // The slot goes in as text, so slot 3 is passed as "3".
            params0.add("iterator@key", ""+key);
        }

        if( servicesObj is IOperation ) {
            rs = QueryFactory.constructQueryResultSet(_iMeta, (IOperation) servicesObj, params0, listener);
        } else {
            rs = QueryFactory.constructQueryResultSet(_iMeta, sqlStatement, params0, listener);
        }

        if( rs != null) {
            // The page size comes from the ParallelPageProviderQueueSize option, with 5000 passed
            // as the default.
            rs.setPageSize(getConfigParameter().resolveLongOverride(DbOptions.ParallelPageProviderQueueSize, 5000));
            rs.setCachePageCount(1);
            rs.setFetchSize(-1);
            if( listener is PageObserver) {
                rs.setResultSetClient((PageObserver) listener);
            }
        }
        } catch {
            ReleaseSemaphoreNum(_connection, queryId, key);
            throw;
        }
    }

    public override ItemList<ConfigReader> ReadPages() {
        try {
            ItemList<ConfigReader> vec=new ItemList<ConfigReader>();

            // Even when nothing was built, the finally block still returns the permit and slot
            // taken in Prepare.
            if( rs == null) {
                return vec;
            }
            // Rows are added while getHasMorePages is false and next(-1) yields a row.
            while(!(rs.getHasMorePages())&&(rs.next(-1))) {
                vec.Add(rs.getDataBean());
            }
            return vec;
        } finally {
            ReleaseSemaphoreNum(_connection, queryId, key);
        }
    }

    // The connection-specific collection of semaphores.
    private static TypeMap<string, System.Threading.Semaphore> semaphores=new TypeMap<string, System.Threading.Semaphore>();
    /// <summary>
    /// Keyed by the connection alone, so every query on a connection draws slot numbers from one
    /// pool, while semaphores are kept per query.
    /// </summary>
    private static TypeMap<string, PageSlotPool> pools=new TypeMap<string, PageSlotPool>();

    /// <summary>
    /// Returns the connection's unused slot numbers as strings and marks them reserved. It throws
    /// when _userconnection is not set and returns an empty list when no pool exists yet.
    /// </summary>
    public static ItemList<string> GetAvailableSlotIds(IDataConnection connection) {

        string userConnection=connection.GetConnectionProperty("_userconnection");
        if(StringUtil2.IsNullOrEmpty(userConnection)) {
            throw ErrorFactory.Create("CoreException", "Unknown connection: _userconnection is not defined", new object[0]);
        }

            lock(pools)
            {

        if( pools.ContainsKey(userConnection)) {
            return pools.Get(userConnection).TakeReadyIds();
        }

            }
        return new ItemList<string>();
    }

    /// <summary>
    /// A MaxThreads value of "8" gives 8; otherwise the default of 5 is passed to ParseInt, and a
    /// CacheException from it also gives 5.
    /// </summary>
    private static int GetMaxThreads(IDataConnection connection) {
        int max_threads=5;
        string max_threads_value=connection.GetConnectionProperty("MaxThreads");
        try {
            max_threads=StringUtil2.ParseInt(max_threads_value, 5);
        } catch(CacheException) {
            max_threads=5;
        }

        return max_threads;
    }
    /// <summary>
    /// The semaphore and pool are created on first use under their table locks, but the wait
    /// happens outside those locks so other lookups are not blocked. With MaxThreads 2, a third
    /// caller on the same query waits until a permit is released.
    /// </summary>
    private static int AcquireSemaphoreNum(IDataConnection connection, string queryId) {
        int iter_num=0;

        System.Threading.Semaphore semphore=null;
        string userconnection=connection.GetConnectionProperty("_userconnection");
        if(StringUtil2.IsNullOrEmpty(userconnection)) {
            throw ErrorFactory.Create("mirorel:pageresult:acquire page", "Unknown connection: _userconnection is not defined", new object[0]);
        }
        string semaphoreName=userconnection+":"+queryId;

                lock(semaphores)
                {

            if(!semaphores.ContainsKey(semaphoreName)) {
                int max_threads=GetMaxThreads(connection);
                System.Threading.Semaphore new_semaphore = new System.Threading.Semaphore(max_threads, max_threads);
                semaphores.Put(semaphoreName, new_semaphore);
                semphore=new_semaphore;
            } else {
                semphore = semaphores.Get(semaphoreName);
            }
                }

        PageSlotPool iter_nums;

                lock(pools)
                {
            if(!pools.ContainsKey(userconnection)) {
                iter_nums=new PageSlotPool();
                pools.Put(userconnection, iter_nums);
            } else {
                iter_nums=pools.Get(userconnection);
            }
                }

        try {
            // The timeout error is thrown inside the try, so callers receive it wrapped as the
            // cause of the acquire failure.
            if(!semphore.WaitOne(120000)) { // Two minute semaphore wait time.
                throw ErrorFactory.Create("mirorel:iterator", "Timeout when acquiring iterator semaphore.", new object[0]);
            }
        } catch(Exception e) {
            throw ErrorFactory.Wrap("mirorel:iterator", "Failed to acquire iterator semaphore.", e, new object[0]);
        }

        iter_num = iter_nums.Acquire();
        return iter_num;
    }

    /// <summary>
    /// A semaphore or pool that ClearConnection or ResetConnection removed or emptied in the
    /// meantime is found missing and skipped.
    /// </summary>
    private static void ReleaseSemaphoreNum(IDataConnection connection, string queryId, int slot) {

        System.Threading.Semaphore semaphore=null;
        string userconnection=connection.GetConnectionProperty("_userconnection");
        string semaphoreName=userconnection+":"+queryId;

                lock(semaphores)
                {
            if(semaphores.ContainsKey(semaphoreName)) {
                semaphore = semaphores.Get(semaphoreName);
            }
                }

                lock(pools)
                {
            if(pools.ContainsKey(userconnection)) {
                PageSlotPool iter_nums = pools.Get(userconnection);
                iter_nums.Release(slot);
            }
                }

        if( semaphore != null ) {
            semaphore.Release(1);
        }
    }

    /// <summary>
    /// Removes all semaphores that belong to a connection.
    /// </summary>
    public static void ClearConnection(IDataConnection connection) {
        string userconnection=connection.GetConnectionProperty("_userconnection");
                lock(semaphores)
                {
            DictionaryCursor keys=semaphores.GetKeyCursor();
            while(keys.MoveNext()) {
                string semaphoreName = (string) keys.GetCurrent();

                // The prefix match with the colon removes the semaphores of every query on this
                // connection, while the connection's pool is emptied rather than removed.
                if( semaphoreName.StartsWith(userconnection+":") == true) {
                    semaphores.Remove(semaphoreName);
                }
            }
                }
                lock(pools)
                {
            DictionaryCursor keys=pools.GetKeyCursor();
            while(keys.MoveNext()) {
                string semaphoreName = (string) keys.GetCurrent();

                if(semaphoreName == userconnection) {
                    PageSlotPool iter_nums = pools.Get(semaphoreName);

                    iter_nums.Reset();
                }
            }
                }
    }

    /// <summary>
    /// Only the named query's semaphore is dropped, but ReleaseAll turns every reserved slot of the
    /// whole connection back to unused; slots in use stay as they are.
    /// </summary>
    public static void ResetConnection(IDataConnection connection, string semaphore) {
        string userconnection=connection.GetConnectionProperty("_userconnection");
        string semaphorename=userconnection+":"+semaphore;
                lock(semaphores)
                {
            if(semaphores.ContainsKey(semaphorename)) {
                semaphores.Remove(semaphorename);
            }
                }
                lock(pools)
                {
            if(pools.ContainsKey(userconnection)) {
                PageSlotPool iter_nums = pools.Get(userconnection);
                iter_nums.ReleaseAll();
            }
                }
    }
}
}
