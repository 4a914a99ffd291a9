/*
 * Holds no members; the private constructor blocks creating instances from outside the class.
 */
namespace ODataProvider
{
    internal class SqlHelpers
    {
        private SqlHelpers()
        {
        }
    }
}
