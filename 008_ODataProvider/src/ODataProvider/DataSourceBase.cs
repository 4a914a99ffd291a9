/*
 * Declares an empty internal class whose only constructor does nothing.
 */
namespace ODataProvider {
internal class DataSourceBase {
public DataSourceBase() {
}
}
}
