/*
 * Declares a bool equality test between two SqlTable values.
 */
using EvdeFen.Sql;

namespace ODataProvider {
    internal interface IJsonTableComparer {
        bool TablesEqual(SqlTable left, SqlTable right);
    }
}
