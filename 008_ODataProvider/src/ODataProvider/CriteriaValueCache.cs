/*
 * Caches SqlValue results per condition under a lowercased "alias->name" key; e.g. alias "T1" and
 * name "Title" give "t1->title". For a null node, Lookup returns null and Store does nothing.
 */
namespace ODataProvider
{
    using EvdeFen.Sql;
    
    
    internal class CriteriaValueCache : KeyValueMap<string, EvdeFen.Sql.SqlValue>
    {
        
        /// <summary>
        /// Static, so one lock is shared by every cache instance; Lookup and Store hold it around
        /// each map access.
        /// </summary>
        private static object SyncRoot = new object();
        
        private static string BuildKey(ConditionNode node)
        {
            // A null alias concatenates as empty text, which gives keys such as "->title".
            string key = node.GetAlias2() + "->" + node.GetName();
            string lowered = key.ToLower();
            return lowered;
        }
        
        public EvdeFen.Sql.SqlValue Lookup(ConditionNode node)
        {
            string key;
            EvdeFen.Sql.SqlValue value;
            bool hasNode = !(node == null);
            if (!hasNode)
            {
                value = null;
            }
            else
            {
                key = BuildKey(node);
                object lockObject;
                System.Threading.Monitor.Enter(lockObject = SyncRoot);
                try
                {
                    // A missing key yields null, just as a null node does.
                    value = (ContainsKey(key) ? Get(key) : null);
                }
                finally
                {
                    System.Threading.Monitor.Exit(lockObject);
                }
            }
            return value;
        }
        
        public void Store(ConditionNode node, EvdeFen.Sql.SqlValue value)
        {
            string key;
            bool hasNode = !(node == null);
            if (hasNode)
            {
                key = BuildKey(node);
                object lockObject;
                System.Threading.Monitor.Enter(lockObject = SyncRoot);
                try
                {
                    Put(key, value);
                }
                finally
                {
                    System.Threading.Monitor.Exit(lockObject);
                }
            }
        }
        
        public bool HasEntries()
        {
            // Reads the size without taking the lock.
            return Size() > 0;
        }
    }
}
