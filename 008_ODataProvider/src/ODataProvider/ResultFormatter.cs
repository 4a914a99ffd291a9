/*
 * Empty internal class; its public constructor performs no work at all.
 */
namespace ODataProvider {
internal class ResultFormatter {
public ResultFormatter() {
}
}
}
