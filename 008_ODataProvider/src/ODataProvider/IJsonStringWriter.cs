/*
 * Declares void string writes: plain, numbered, three-string, packed with byte and bool arrays,
 * and a tail.
 */
namespace ODataProvider {
    internal interface IJsonStringWriter {
        void WriteString(string value);
        void WriteNumbered(int index, string value);
        void WriteTriple(int index, string first, string second, string third);
        void WritePacked(byte[] data, string name, string type, string value, bool[] flags);
        void WriteTail(string value);
    }
}
