/*
 * Units of an interval field, from YEAR down to SECOND, largest first.
 */
namespace EvdeFen.Sql
{
    public enum SqlIntervalFieldTypes
    {
        YEAR,
        MONTH,
        DAY,
        HOUR,
        MINUTE,
        SECOND
    }

}
