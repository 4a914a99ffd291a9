/*
 * Declares an internal class that has nothing but an empty public constructor.
 */
namespace GoogleSheets
{
internal class NoOpKeeper
{
    public NoOpKeeper()
    {
    }
}
}
