/*
 * Lists the comparison operators a condition can carry. NONE is the first member, so it is the
 * default value.
 */
using ODataProvider;

namespace EvdeFen.Sql
{
    public enum ComparisonType
    {
        NONE,
        EQUAL,

        BIGGER_EQUAL,
        BIGGER,
        SMALLER_EQUAL,
        SMALLER,
        NOT_EQUAL,

        IS_NOT,
        IS,

        FALSE,
        LIKE,
        IN,
        NOT_IN,
        CONTAINS,
        CUSTOM

    }

}
