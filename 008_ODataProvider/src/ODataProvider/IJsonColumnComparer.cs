/*
 * Declares a comparison of two SqlColumn values that returns a bool.
 */
using EvdeFen.Sql;

namespace ODataProvider {
    internal interface IJsonColumnComparer {
        bool ColumnsEqual(SqlColumn left, SqlColumn right);
    }
}
