/*
 * Exposes a function argument's column binding and its constant value binding.
 */
namespace EvdeFen.Sql
{
    public interface IFunctionArg
    {
        ColumnInfo GetDynamicBinding();
        SqlValue GetStaticBinding();
    }
}
