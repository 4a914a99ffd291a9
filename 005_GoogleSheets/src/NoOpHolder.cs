/*
 * Declares an internal class whose only member is an empty public constructor.
 */
namespace GoogleSheets
{
internal class NoOpHolder
{
    public NoOpHolder()
    {
    }
}
}
