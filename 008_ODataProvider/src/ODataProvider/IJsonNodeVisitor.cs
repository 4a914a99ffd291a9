/*
 * Extends IJsonBufferWriter with one call that takes a child IJsonBufferWriter.
 */
namespace ODataProvider {
    internal interface IJsonNodeVisitor : IJsonBufferWriter {
        void VisitChild(IJsonBufferWriter child);
    }
}
