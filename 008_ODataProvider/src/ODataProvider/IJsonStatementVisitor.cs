/*
 * Declares one visit that receives a SqlStatement together with its IDataMetadata.
 */
using EvdeFen.Sql;

namespace ODataProvider {
    internal interface IJsonStatementVisitor {
        void VisitStatement(SqlStatement statement, IDataMetadata metadata);
    }
}
