/*
 * Declares one method that receives a byte buffer range by offset and count.
 */
namespace ODataProvider {
    internal interface IJsonBlockReader {
        void ReadChunk(byte[] buffer, int offset, int count);
    }
}
