/*
 * Window frame bounds: either unbounded end, the current row, or offsets before or after it.
 */
namespace EvdeFen.Sql
{
    public enum WinFrameOptionType
    {
        UNBOUNDED_PRECEDING,
        UNBOUNDED_FOLLOWING,
        CURRENT_ROW,
        PRECEDING,
        FOLLOWING
    }

}
