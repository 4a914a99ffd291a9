/*
 * Rates an evaluation as complete, none or partial; Complete is the default.
 */
namespace EvdeFen.Sql
{
    public enum ResultInfo
    {
        Complete,
        None,
        Partial
    }
}
