/*
 * Name source that reports no names for any catalog, schema or table.
 */
using EvdeFen.Sql;

namespace ODataProvider {
    internal class NullNameSource : INameSource {
        public string[] GetNames(string catalog, string schema, string table) {
            string[] names = new string[0];
            return names;
        }
    }
}
