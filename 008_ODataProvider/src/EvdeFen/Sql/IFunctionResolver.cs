/*
 * Maps formula columns to functions, finds functions by name with search options, and registers
 * new ones. It also tells whether a formula runs server-side for a table.
 */
using System;

namespace EvdeFen.Sql
{
    public interface IFunctionResolver
    {
        IFunction ResolveFunction(SqlFormulaColumn formula);
        IFunction GetRegisteredFunction(String name, int searchOptions);
        void Register(IFunction function);
        bool IsServerSideFunction(String tableName, SqlFormulaColumn formula);
    }
}
