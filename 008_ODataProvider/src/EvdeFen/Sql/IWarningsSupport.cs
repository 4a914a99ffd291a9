/*
 * Lets callers read the collected SQL warnings and clear them.
 */
using ODataProvider;

namespace EvdeFen.Sql
{
    public interface IWarningsSupport
    {
        ValueList<SQLWarning> GetWarnings();
        void ClearWarnings();
    }
}
