/*
 * Declares void writes for encoded byte chunks by offset and count, flagged bytes, indexed fields
 * and values, and a marker.
 */
namespace ODataProvider {
    internal interface IJsonTextWriter {
        void WriteChunk(byte[] data, string name, string type, string encoding, int offset, int count);
        void WriteFlag(byte[] data, string name, string type, string encoding, bool flag);
        void WriteField(string name, int index, string value, int length);
        void WriteIndexed(int index, string value);
        void WriteMarker(string marker);
    }
}
