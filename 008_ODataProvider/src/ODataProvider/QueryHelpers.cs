/*
 * Declares an empty internal class with a no-op public constructor.
 */
namespace ODataProvider {
internal class QueryHelpers {
public QueryHelpers() {
}
}
}
