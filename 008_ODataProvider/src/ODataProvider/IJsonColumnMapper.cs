/*
 * Declares a SqlColumn to SqlExpression mapping, plus a bool test, IsMapped.
 */
using EvdeFen.Sql;

namespace ODataProvider {
    internal interface IJsonColumnMapper {
        SqlExpression MapColumn(SqlColumn column);
        bool IsMapped(SqlColumn column);
    }
}
