/*
 * Extends olj with header, row, flag, value and item writes, plus a Complete call that takes no
 * arguments.
 */
namespace ODataProvider {
    internal interface IJsonRecordWriter : olj {
        void WriteHeader(int index, string name);
        void WriteRow(string name, int index, string value);
        void WriteFlags(byte[] data, bool flag);
        void WriteValue(int index, string value);
        void WriteItem(int index, string value);
        void Complete();
    }
}
