/*
 * Predicate deciding whether a PathHelper and string pair matches.
 */
namespace FacebookConnector
{
    internal interface IFilter
    {
        bool Matches(PathHelper path, string str);
    }
}
