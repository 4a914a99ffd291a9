/*
 * Window frame units: ROWS counts physical rows, while RANGE groups rows by value.
 */
namespace EvdeFen.Sql
{
    public enum WinFrameType
    {
        ROWS,
        RANGE
    }

}
