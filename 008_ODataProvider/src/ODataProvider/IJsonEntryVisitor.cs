/*
 * Declares a single visit callback that receives one xP entry.
 */
namespace ODataProvider {
    internal interface IJsonEntryVisitor {
        void VisitEntry(xP entry);
    }
}
