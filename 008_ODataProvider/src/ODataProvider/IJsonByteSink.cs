/*
 * Declares a byte read that returns an int, ranged and whole-buffer writes, an ErrorFormatter
 * write, closing, a flushed flag and reset.
 */
namespace ODataProvider {
    internal interface IJsonByteSink {
        int ReadBytes(byte[] buffer, int offset, int count);
        void WriteRange(byte[] buffer, int offset, int count, int start, int length);
        void WriteBuffer(byte[] buffer);
        void WriteToken(ErrorFormatter formatter);
        void Close();
        void SetFlushed(bool flushed);
        void Reset();
    }
}
