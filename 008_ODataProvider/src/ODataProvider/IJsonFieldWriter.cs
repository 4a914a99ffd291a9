/*
 * Declares paired WriteOpen and WriteClose calls keyed by index and name, SetIndent and WriteLevel
 * taking ints, and writers for fields, labels, flagged bytes, sized binary ranges and queries.
 * WriteField takes seven strings followed by a bool, so positional calls depend on argument order.
 */
namespace ODataProvider {
    internal interface IJsonFieldWriter {
        void WriteOpen(int index, string name);
        void WriteClose(int index, string name);
        void WriteField(string name, string type, string format, string source, string target, string prefix, string value, bool flag);
        void SetIndent(int indent);
        void WriteNamed(int index, string name);
        void WriteFlagged(byte[] data, string name, string type, string value, bool[] flags);
        void WriteLabel(string label);
        void WriteLevel(int level);
        void WriteSized(int index, long position, int length, byte[] data);
        void WriteQuery(string name, string type, string value, long position, string prefix, string suffix);
    }
}
