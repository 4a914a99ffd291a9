/*
 * Declares one method, UpdateHash, that takes a byte buffer with an offset and count.
 */
namespace ODataProvider {
    internal interface IJsonBufferWriter {
        void UpdateHash(byte[] buffer, int offset, int count);
    }
}
