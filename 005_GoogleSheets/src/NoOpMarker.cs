/*
 * Declares an internal class holding only an empty public constructor and no state.
 */
namespace GoogleSheets
{
internal class NoOpMarker
{
    public NoOpMarker()
    {
    }
}
}
