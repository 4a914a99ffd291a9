/*
 * Declares an internal class with no members.
 */
namespace ODataProvider
{
    internal class EmptyContainer
    {
    }
}
