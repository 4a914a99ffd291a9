/*
 * Acquires connections for an edition and connection string, optionally with extra properties. It
 * also releases them, and clears one string's pool or all pools.
 */
using ODataProvider;

namespace EvdeFen.Sql
{
    public interface IConnectionPool
    {
        IDataConnection Acquire(string edition, string connectionString);
        IDataConnection Acquire(string edition, string connectionString, NameValueStore properties);
        void ReleaseConn(IDataConnection conn);
        void ClearPool(string connectionString);
        void ClearAll();
    }
}
