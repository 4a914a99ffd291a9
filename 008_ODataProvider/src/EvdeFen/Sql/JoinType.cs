/*
 * Lists join kinds. NONE is the last member, so a default JoinType is LEFT, not NONE.
 */
namespace EvdeFen.Sql
{
    public enum JoinType
    {
        LEFT,
        RIGHT,
        FULL,
        INNER,
        CROSS,
        NATURAL,
        COMMA,
        LEFT_SEMI,
        LEFT_ANTI,
        NONE
    }
}
