/*
 * Exposes an operation that closes the XML reader or writer whose handle is given in the handle
 * input.
 */
namespace RssDataProvider
{
    internal class CloseXmlReaderProcedure : IOperation
    {
        public CloseXmlReaderProcedure() { }

        public string GetDescription() => "<mirorel:info desc='Stop reading or writing an XML document. '> <input name='handle' desc='The handle of the specified XML reader.' required='true' /></mirorel:info>";

        public void Execute(ConfigSource p0) => XmlHandles.CloseHandle(p0.Get("handle"));
    }
}
