/*
 * Declares nine write methods that take string arguments in different combinations. WriteBulk has
 * the widest signature, and WriteBulkFlagged pairs a byte array with a bool array. Every member
 * returns void, so results reach callers only through the implementing object.
 */
namespace ODataProvider {
    internal interface IJsonBulkWriter {
        void WriteRowBulk(string name, string type, string value, bool flag, string suffix);
        void WriteRowSet(string name, string type, string value, string prefix, string suffix);
        void WriteRowCounted(string name, string type, string value, string suffix, int count);
        void WriteNumberedBulk(int index, string value);
        void WriteBulk(string name, int index, int count, string type, string value, string prefix, string suffix, int flags, string target);
        void WriteBulkFlagged(byte[] data, string name, string type, string value, bool[] flags);
        void WriteBulkLabel(string label);
        void WriteBulkPair(string name, string value);
        void WriteBulkQuad(string name, string type, string value, string suffix);
    }
}
